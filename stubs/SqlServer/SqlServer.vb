' Stand-in for SQL Server: speaks just enough TDS to the site's SqlClient and runs every
' statement on SQLite. Usage: SqlServer PORT DATABASE-FILE (listens on 127.0.0.1 only).
Module SqlServer
    Dim Db As SqliteConnection

    Sub Main(args As String())
        Db = New SqliteConnection("Data Source=" & args(1))
        Db.Open()
        ' SQL Server's catalogue of user tables, as the table list asks it
        Call New SqliteCommand("CREATE TEMP VIEW SysObjects AS SELECT name, 'U' COLLATE NOCASE AS type FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'", Db).ExecuteNonQuery()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim s As Stream = listener.AcceptTcpClient().GetStream()
            Task.Run(Sub() Serve(s))
        Loop
    End Sub

    Sub Serve(s As Stream)
        Try
            Do
                Dim type As Byte, msg = Receive(s, type)
                Dim m As New MemoryStream, w As New BinaryWriter(m, Encoding.Unicode)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login is accepted; LOGINACK for TDS 7.4
                        w.Write(New Byte() {&HAD, 22, 0, 1, &H74, 0, 0, 4})
                        Name(w, "SQLite")
                        w.Write(New Byte() {3, 0, 0, 0})
                        Done(w, 0, 0)
                    Case 1 ' SQL batch: the text follows ALL_HEADERS
                        Dim skip = BitConverter.ToInt32(msg, 0)
                        Batch(w, Encoding.Unicode.GetString(msg, skip, msg.Length - skip))
                End Select
                Send(s, m.ToArray())
            Loop
        Catch
            s.Close()
        End Try
    End Sub

    Function Receive(s As Stream, ByRef type As Byte) As Byte()
        Dim m As New MemoryStream, header(7) As Byte
        Do
            s.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(body)
            m.Write(body)
        Loop Until (header(1) And 1) = 1
        Return m.ToArray()
    End Function

    Sub Send(s As Stream, data As Byte())
        Dim sent = 0
        Do
            Dim n = Math.Min(4088, data.Length - sent)
            s.Write(New Byte() {4, If(sent + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0})
            s.Write(data, sent, n)
            sent += n
        Loop While sent < data.Length
    End Sub

    Sub Batch(w As BinaryWriter, sql As String)
        ' FMTONLY ON asks for the columns alone; SQLite knows none of these SET options
        Dim fmtOnly = sql.ToUpper.Contains("SET FMTONLY ON")
        sql = Regex.Replace(sql, "SET (FMTONLY|NO_BROWSETABLE) \w+;?", "", RegexOptions.IgnoreCase)
        ' Every client shares this one SQLite connection, and statements run one at a time. SQL
        ' Server gives each session its own state, but here a transaction or temp table opened by
        ' one client is seen by all.
        SyncLock Db
            Try
                Using command As New SqliteCommand(sql, Db), r = command.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Result(w, r, fmtOnly)
                    Loop While r.NextResult()
                    Done(w, If(r.RecordsAffected < 0, 0, &H10), Math.Max(r.RecordsAffected, 0))
                End Using
            Catch ex As Exception
                w.BaseStream.SetLength(0)
                ' Every failure is reported as error 50000, severity 16, with SQLite's message
                ' text, whereas SQL Server sends the number of the actual error.
                w.Write(CByte(&HAA)) : w.Write(CShort(14 + 2 * ex.Message.Length)) : w.Write(50000)
                w.Write(New Byte() {1, 16}) : w.Write(CShort(ex.Message.Length)) : w.Write(ex.Message.ToCharArray())
                w.Write(New Byte() {0, 0, 1, 0, 0, 0})
                Done(w, 2, 0)
            End Try
        End SyncLock
    End Sub

    Sub Result(w As BinaryWriter, r As SqliteDataReader, fmtOnly As Boolean)
        Dim types(r.FieldCount - 1)() As Byte
        w.Write(CByte(&H81)) : w.Write(CShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            ' by the SQLite affinity of the column: bigint, float, else nvarchar(4000)
            Dim t = r.GetDataTypeName(i).ToUpper
            ' Columns declared int, smallint or tinyint all come back as bigint here, unlike SQL
            ' Server, which reports the declared type.
            types(i) = If(t Like "*INT*", New Byte() {&H26, 8}, If(t Like "*REAL*" Or t Like "*FLOA*" Or t Like "*DOUB*", New Byte() {&H6D, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
            w.Write(0) : w.Write(CShort(1)) : w.Write(types(i))
            Name(w, r.GetName(i))
        Next
        Dim count = 0
        Do While Not fmtOnly AndAlso r.Read()
            count += 1
            w.Write(CByte(&HD1))
            For i = 0 To r.FieldCount - 1
                Dim v = r.GetValue(i)
                If IsDBNull(v) Then
                    w.Write(If(types(i)(0) = &HE7, New Byte() {&HFF, &HFF}, New Byte() {0}))
                ElseIf types(i)(0) = &H26 Then
                    w.Write(CByte(8)) : w.Write(CLng(v))
                ElseIf types(i)(0) = &H6D Then
                    w.Write(CByte(8)) : w.Write(CDbl(v))
                Else
                    w.Write(CShort(v.ToString.Length * 2)) : w.Write(v.ToString.ToCharArray())
                End If
            Next
        Loop
        Done(w, &H11, count)
    End Sub

    Sub Name(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(text.ToCharArray())
    End Sub

    Sub Done(w As BinaryWriter, status As Short, count As Long)
        w.Write(CByte(&HFD)) : w.Write(status) : w.Write(CShort(0)) : w.Write(count)
    End Sub
End Module
