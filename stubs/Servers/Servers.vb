' Stand-in for the two servers tmAct's sign-in needs and that can't be had here:
' the agency's SSO portal (HTTP, 127.0.0.1:8081) and SQL Server (TDS, 127.0.0.1:1433, one SQLite file a database).
' Arguments: data folder, portal keys file, then NAME=script.sql+script.sql for each database, made anew at start.

Module Servers
    Dim DataDir As String
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        DataDir = args(0)
        For Each db In args.Skip(2)
            Dim parts = db.Split("="c)
            File.Delete(Path.Combine(DataDir, parts(0) & ".db"))
            Using cn = Open(parts(0)), cm = cn.CreateCommand()
                For Each script In parts(1).Split("+"c)
                    cm.CommandText = File.ReadAllText(script)
                    cm.ExecuteNonQuery()
                Next
            End Using
        Next
        Call New Threading.Thread(Sub() Portal(args(1))).Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Session(client)).Start()
        Loop
    End Sub

    ' GET /PortalSSO/CheckKey?SSOkey=K: Base64 of the "alias|userID" listed for K in the keys file, else empty
    Sub Portal(keysFile As String)
        Dim http As New HttpListener()
        http.Prefixes.Add("http://127.0.0.1:8081/PortalSSO/")
        http.Start()
        Do
            Dim ctx = http.GetContext()
            Dim answer = ""
            Dim key = ctx.Request.QueryString("SSOkey")
            If ctx.Request.Url.AbsolutePath = "/PortalSSO/CheckKey" Then
                For Each line In File.ReadAllLines(keysFile)
                    Dim p = line.Split(" "c, 2)
                    If Not line.StartsWith("#") AndAlso p.Length = 2 AndAlso p(0) = key Then answer = Convert.ToBase64String(Encoding.UTF8.GetBytes(p(1)))
                Next
            End If
            ctx.Response.OutputStream.Write(Encoding.ASCII.GetBytes(answer))
            ctx.Response.Close()
        Loop
    End Sub

    Function Open(name As String) As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & Path.Combine(DataDir, name & ".db"))
        cn.Open()
        ' getdate() here returns local time as text in yyyy-MM-dd HH:mm:ss, not a datetime value
        ' as in SQL Server.
        cn.CreateFunction("getdate", Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Return cn
    End Function

    Sub Session(client As TcpClient)
        Dim s = client.GetStream()
        Dim cn As SqliteConnection = Nothing
        Try
            Do
                Dim type As Byte, msg = ReadMessage(s, type)
                Dim out As New MemoryStream, w As New BinaryWriter(out)
                Select Case type
                    Case &H12 ' PRELOGIN: a version and encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: the database name
                        ' Only the database name is read from the login; the user name and
                        ' password are ignored, so any credentials are accepted, unlike SQL
                        ' Server, which checks them.
                        Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), 2 * BitConverter.ToUInt16(msg, 70))
                        ' A database name with no file gets a new empty SQLite file instead of the
                        ' login error SQL Server gives.
                        cn = Open(name)
                        Token(w, &HE3, Sub(t)
                                           t.Write(CByte(1)) : BVarChar(t, name) : BVarChar(t, "")
                                       End Sub)
                        Token(w, &HE3, Sub(t)
                                           t.Write(CByte(7)) : t.Write(CByte(5)) : t.Write(Collation) : t.Write(CByte(0))
                                       End Sub)
                        Token(w, &HAD, Sub(t)
                                           t.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(t, "Servers") : t.Write(0)
                                       End Sub)
                        Done(w, 0, 0, 0)
                    Case 1 ' SQL batch, after ALL_HEADERS
                        Dim start = BitConverter.ToInt32(msg, 0)
                        Run(w, cn, Encoding.Unicode.GetString(msg, start, msg.Length - start), New List(Of SqliteParameter))
                    Case 3 ' RPC sp_executesql: @stmt, @params, then the values
                        Dim p = BitConverter.ToInt32(msg, 0)
                        p += If(BitConverter.ToUInt16(msg, p) = &HFFFF, 4, 2 + 2 * BitConverter.ToUInt16(msg, p)) + 2
                        Dim values As New List(Of SqliteParameter)
                        While p < msg.Length
                            Dim name = Encoding.Unicode.GetString(msg, p + 1, 2 * msg(p))
                            p += 2 + 2 * msg(p)
                            Dim value As Object = DBNull.Value
                            If msg(p) = &HE7 Then
                                Dim length = BitConverter.ToUInt16(msg, p + 8)
                                If length <> &HFFFF Then value = Encoding.Unicode.GetString(msg, p + 10, length) Else length = 0
                                p += 10 + length
                            ElseIf msg(p) = &H26 Then
                                Select Case msg(p + 2)
                                    Case 1 : value = CLng(msg(p + 3))
                                    Case 2 : value = BitConverter.ToInt16(msg, p + 3)
                                    Case 4 : value = BitConverter.ToInt32(msg, p + 3)
                                    Case 8 : value = BitConverter.ToInt64(msg, p + 3)
                                End Select
                                p += 3 + msg(p + 2)
                            Else
                                ' Only NVARCHAR and INTN parameters are read; any other type
                                ' throws, where SQL Server accepts it.
                                Throw New NotSupportedException("TDS type " & msg(p))
                            End If
                            values.Add(New SqliteParameter(name, value))
                        End While
                        ' The @params declarations are skipped, so the declared parameter types
                        ' are never applied.
                        Run(w, cn, values(0).Value, values.Skip(2).ToList())
                    Case Else
                        ' Other message types, such as transaction requests, get no reply at all,
                        ' unlike SQL Server.
                        Continue Do
                End Select
                Send(s, out.ToArray())
            Loop
        Catch ex As IOException
        Finally
            cn?.Dispose()
            client.Close()
        End Try
    End Sub

    ' Each result set as COLMETADATA, ROWs and DONE; then the rows changed, or the error
    Sub Run(w As BinaryWriter, cn As SqliteConnection, sql As String, values As List(Of SqliteParameter))
        Try
            Using cm = cn.CreateCommand()
                ' The batch runs as SQLite SQL, so T-SQL syntax that SQLite lacks fails here even
                ' where SQL Server would accept it.
                cm.CommandText = sql
                cm.Parameters.AddRange(values)
                Using r = cm.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Table(w, r)
                    Loop While r.NextResult()
                    If r.RecordsAffected >= 0 Then Done(w, &H10, &HC3, r.RecordsAffected) Else Done(w, 0, &HC1, 0)
                End Using
            End Using
        Catch ex As SqliteException
            Token(w, &HAA, Sub(t)
                               ' Every SQLite error is reported as error 50000 with severity 16,
                               ' whatever the cause.
                               t.Write(50000) : t.Write(CByte(1)) : t.Write(CByte(16))
                               t.Write(CUShort(ex.Message.Length)) : t.Write(Encoding.Unicode.GetBytes(ex.Message))
                               BVarChar(t, "Servers") : BVarChar(t, "") : t.Write(1)
                           End Sub)
            Done(w, 2, 0, 0)
        End Try
    End Sub

    ' A column is INTN 8 when all its values are integers, else NVARCHAR
    Sub Table(w As BinaryWriter, r As SqliteDataReader)
        Dim rows As New List(Of Object())
        While r.Read()
            Dim row(r.FieldCount - 1) As Object
            r.GetValues(row)
            rows.Add(row)
        End While
        Dim isInt(r.FieldCount - 1) As Boolean
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            Dim col = i
            ' Column types come from the data: a column holding only integers or NULLs becomes
            ' bigint, and anything else, including dates, reals and columns with no rows, is sent
            ' as nvarchar text.
            isInt(i) = rows.Count > 0 AndAlso rows.All(Function(row) TypeOf row(col) Is Long OrElse TypeOf row(col) Is DBNull)
            w.Write(0) : w.Write(CUShort(1))
            If isInt(i) Then w.Write(New Byte() {&H26, 8}) Else w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Collation)
            BVarChar(w, r.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                If TypeOf row(i) Is DBNull Then
                    If isInt(i) Then w.Write(CByte(0)) Else w.Write(CUShort(&HFFFF))
                ElseIf isInt(i) Then
                    w.Write(CByte(8)) : w.Write(CLng(row(i)))
                Else
                    Dim text = Encoding.Unicode.GetBytes(row(i).ToString())
                    w.Write(CUShort(text.Length)) : w.Write(text)
                End If
            Next
        Next
        Done(w, &H11, &HC1, rows.Count)
    End Sub

    Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim m As New MemoryStream
        body(New BinaryWriter(m))
        w.Write(type) : w.Write(CUShort(m.Length)) : w.Write(m.ToArray())
    End Sub

    Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Sub Done(w As BinaryWriter, status As UShort, command As UShort, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(command) : w.Write(count)
    End Sub

    Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            s.ReadExactly(header, 0, 8)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(body, 0, body.Length)
            message.Write(body)
            type = header(0)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    ' Replies in packets of at most 4096 bytes, status 1 on the last
    Sub Send(s As Stream, data As Byte())
        Dim p = 0
        Do
            Dim n = Math.Min(4088, data.Length - p)
            Dim last As Byte = If(p + n = data.Length, 1, 0)
            s.Write(New Byte() {4, last, CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0})
            s.Write(data, p, n)
            p += n
        Loop Until p = data.Length
    End Sub
End Module
