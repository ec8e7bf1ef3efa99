' Stand-in for SQL Server: speaks as much TDS as System.Data.SqlClient needs on 127.0.0.1:1433 and
' hands each batch to SQLite, one file a database in the folder given at its start. A SQL login
' must match the one given at its start; a trusted (SSPI) login is taken without checking its ticket.
Module TdsServer
    Dim Folder, User, Pass As String

    Sub Main(args() As String)
        Folder = args(0) : User = args(1) : Pass = args(2)
        Dim l As New TcpListener(IPAddress.Loopback, 1433)
        l.Start()
        Do
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start(l.AcceptTcpClient())
        Loop
    End Sub

    Sub Serve(c As Object)
        Dim s As Stream = c.GetStream(), cn As DbConnection = Nothing, tx As DbTransaction = Nothing
        Try
            Do
                Dim m As New MemoryStream, h(7) As Byte
                Do
                    Fill(s, h)
                    Dim b(h(2) * 256 + h(3) - 9) As Byte
                    Fill(s, b)
                    m.Write(b, 0, b.Length)
                Loop Until (h(1) And 1) = 1
                Dim d = m.ToArray(), o As New MemoryStream, w As New BinaryWriter(o), n = 0
                If h(0) <> &H12 And h(0) <> &H10 Then n = BitConverter.ToInt32(d, 0)
                Select Case h(0)
                    Case &H12
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        For i = BitConverter.ToUInt16(d, 44) To BitConverter.ToUInt16(d, 44) + 2 * BitConverter.ToUInt16(d, 46) - 1
                            d(i) = d(i) Xor &HA5
                            d(i) = d(i) << 4 Or d(i) >> 4
                        Next
                        Dim u = Text(d, 40), db = Text(d, 68)
                        If BitConverter.ToUInt16(d, 80) = 0 And (u <> User Or Text(d, 44) <> Pass) Then
                            Fail(w, 18456, 14, "Login failed for user '" & u & "'.")
                        Else
                            cn = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
                            ' Opens a file named after the requested database, and SQLite's
                            ' default mode creates that file if it is missing, unlike SQL Server,
                            ' which refuses a login to a database that does not exist.
                            cn.ConnectionString = "Data Source=" & Path.Combine(Folder, db & ".db")
                            cn.Open()
                            Token(w, &HE3, {1}, Name(db), {0})
                            Token(w, &HAD, {1, &H74, 0, 0, 4}, Name("TdsServer"), {1, 0, 0, 0})
                            Done(w, 0, 0, 0)
                        End If
                    Case 1
                        Try
                            Batch(w, cn, tx, Encoding.Unicode.GetString(d, n, d.Length - n))
                        Catch ex As Exception
                            o.SetLength(0)
                            ' Any failure comes back as error 50000, severity 16, with the
                            ' exception's own message, unlike SQL Server, which gives each error
                            ' its own number; output already written for the batch is dropped
                            ' first.
                            Fail(w, 50000, 16, ex.Message)
                        End Try
                    Case &HE
                        ' Every transaction gets descriptor 1, where SQL Server gives each one its
                        ' own.
                        Dim id = BitConverter.GetBytes(1L)
                        Select Case d(n)
                            Case 5 : tx = cn.BeginTransaction() : Token(w, &HE3, {8, 8}, id, {0})
                            Case 7 : tx.Commit() : tx = Nothing : Token(w, &HE3, {9, 0, 8}, id)
                            Case Else : tx.Rollback() : tx = Nothing : Token(w, &HE3, {10, 0, 8}, id)
                        End Select
                        Done(w, 0, 0, 0)
                End Select
                Send(s, o.ToArray())
            Loop
        Catch
        End Try
        If cn IsNot Nothing Then cn.Close()
        c.Close()
    End Sub

    ' Runs the SQL and writes its result sets (bigint, float or nvarchar columns) and the count of
    ' the rows that its statements touched.
    Sub Batch(w As BinaryWriter, cn As DbConnection, tx As DbTransaction, sql As String)
        Dim cmd = cn.CreateCommand()
        cmd.CommandText = sql
        cmd.Transaction = tx
        Using r = cmd.ExecuteReader()
            Do
                If r.FieldCount > 0 Then
                    Dim k(r.FieldCount - 1) As Integer, rows = 0L
                    w.Write(CByte(&H81)) : w.Write(CShort(r.FieldCount))
                    For i = 0 To k.Length - 1
                        Dim tc = Type.GetTypeCode(r.GetFieldType(i))
                        ' Only three column types are sent: Boolean, Char and integer types as
                        ' bigint, Single, Double and Decimal as float, and all else as nvarchar,
                        ' where SQL Server keeps each column's own type.
                        k(i) = If(tc < 3 Or tc > 15, 2, If(tc > 12, 1, 0))
                        w.Write(0) : w.Write(CShort(1))
                        w.Write(Choose(k(i) + 1, New Byte() {&H26, 8}, New Byte() {&H6D, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
                        w.Write(Name(r.GetName(i)))
                    Next
                    While r.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To k.Length - 1
                            Dim v = r.GetValue(i)
                            If IsDBNull(v) Then
                                If k(i) < 2 Then w.Write(CByte(0)) Else w.Write(CShort(-1))
                            ElseIf k(i) = 2 Then
                                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                                w.Write(CShort(b.Length)) : w.Write(b)
                            Else
                                w.Write(CByte(8))
                                If k(i) = 0 Then w.Write(Convert.ToInt64(v)) Else w.Write(Convert.ToDouble(v))
                            End If
                        Next
                        rows += 1
                    End While
                    Done(w, &H11, &HC1, rows)
                End If
            Loop While r.NextResult()
            Done(w, If(r.RecordsAffected < 0, 0, &H10), 0, Math.Max(r.RecordsAffected, 0))
        End Using
    End Sub

    Function Text(d As Byte(), at As Integer) As String
        Return Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), 2 * BitConverter.ToUInt16(d, at + 2))
    End Function

    Function Name(t As String) As Byte()
        Return {CByte(t.Length)}.Concat(Encoding.Unicode.GetBytes(t)).ToArray()
    End Function

    Sub Token(w As BinaryWriter, t As Byte, ParamArray parts()() As Byte)
        Dim b = parts.SelectMany(Function(p) p).ToArray()
        w.Write(t) : w.Write(CShort(b.Length)) : w.Write(b)
    End Sub

    Sub Done(w As BinaryWriter, status As Short, cmd As Short, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(cmd) : w.Write(count)
    End Sub

    Sub Fail(w As BinaryWriter, number As Integer, level As Byte, message As String)
        Token(w, &HAA, BitConverter.GetBytes(number), {1, level}, BitConverter.GetBytes(CShort(message.Length)),
              Encoding.Unicode.GetBytes(message), {0, 0}, BitConverter.GetBytes(0))
        Done(w, 2, 0, 0)
    End Sub

    Sub Fill(s As Stream, b As Byte())
        Dim i = 0
        While i < b.Length
            Dim n = s.Read(b, i, b.Length - i)
            If n = 0 Then Throw New EndOfStreamException()
            i += n
        End While
    End Sub

    Sub Send(s As Stream, d As Byte())
        Dim i = 0
        Do
            Dim n = Math.Min(4088, d.Length - i)
            s.Write(New Byte() {4, If(i + n = d.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            s.Write(d, i, n)
            i += n
        Loop While i < d.Length
    End Sub
End Module
