' Stand-in for SQL Server, for development and tests only.
' It answers SQL Server's wire protocol (TDS 7.4, without TLS) on 127.0.0.1, so that the program's own
' System.Data.SqlClient talks to it unchanged, and runs each statement, rewritten from T-SQL where
' PostgreSQL differs (Tsql.vb), on a PostgreSQL server. One thread and one PostgreSQL session per
' client connection; every statement runs in autocommit. stubs/sqlserver/start runs it.
'
' Usage:  SqlServerStub PORT PGBASE              serve on 127.0.0.1:PORT
'         SqlServerStub load PGBASE DB FILE      run the T-SQL script FILE (split on GO lines and ';') on DB
' PGBASE is an Npgsql connection string without the database, e.g.
' "Host=127.0.0.1;Port=54330;Username=postgres"; the database is the login's Initial Catalog, in lower case.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Function Main(args As String()) As Integer
        If args.Length = 4 AndAlso args(0) = "load" Then Return Load(args(1), args(2).ToLowerInvariant(), args(3))
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: SqlServerStub PORT PGBASE | SqlServerStub load PGBASE DB FILE")
            Return 2
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0))
        Do
            Dim s As New Session(listener.AcceptTcpClient(), args(1))
            Dim th As New Thread(AddressOf s.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function

    Function Load(pgBase As String, db As String, file As String) As Integer
        Using pg = Tsql.Open(pgBase, db)
            For Each st In Tsql.SplitScript(IO.File.ReadAllText(file))
                Try
                    Using cmd As New NpgsqlCommand(st, pg)
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As PostgresException
                    Console.Error.WriteLine(file & ": " & ex.MessageText & vbLf & "in: " & st)
                    Return 1
                End Try
            Next
        End Using
        Return 0
    End Function
End Module

' One client connection.
Class Session
    ' SQL_Latin1_General_CP1_CI_AS. SqlClient needs this collation (login ENVCHANGE and nvarchar
    ' columns) for string parameters and case-insensitive GetOrdinal.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared lastSpid As Integer = 50
    Private ReadOnly client As TcpClient, net As NetworkStream, pgBase As String, spid As Integer
    Private ReadOnly buf As New MemoryStream, w As New BinaryWriter(buf)
    Private pg As NpgsqlConnection
    Private packetSize As Integer = 4096, packetId As Integer = 1

    Sub New(client As TcpClient, pgBase As String)
        Me.client = client : Me.pgBase = pgBase
        client.NoDelay = True
        net = client.GetStream()
        spid = Interlocked.Increment(lastSpid)
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Integer
                Dim data = ReadMessage(type)
                If data Is Nothing Then Exit Do
                ' A pooled connection's first request has the reset-connection status bit: every
                ' statement runs in autocommit, so there is no state to reset.
                Try
                    Select Case type
                        Case &H12 : w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 : Login(data)
                        Case &H1 : Execute(Encoding.Unicode.GetString(data, AllHeaders(data), data.Length - AllHeaders(data)), Nothing, False)
                        Case &H3 : Rpc(data)
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New NotSupportedException("request type " & type & " is not supported")
                    End Select
                Catch ex As NotSupportedException
                    buf.SetLength(0)
                    ErrorToken(ex.Message)
                    Done(&HFD, 2, 0, 0)
                End Try
                Send()
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("session " & spid & ": " & ex.ToString())
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads one request (all its packets); Nothing when the client has closed the connection.
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim data As New MemoryStream, header(7) As Byte
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExact(body, body.Length) Then Return Nothing
            data.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadExact(b As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = net.Read(b, got, n - got)
            If k = 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ' Sends the tokens written to buf as one reply, in packets of the negotiated size.
    Private Sub Send()
        Dim payload = buf.ToArray(), packets As New MemoryStream, pos = 0
        buf.SetLength(0)
        Do
            Dim n = Math.Min(packetSize - 8, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            packets.Write(New Byte() {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, spid >> 8, spid And 255, packetId, 0}, 0, 8)
            packets.Write(payload, pos, n)
            packetId = (packetId + 1) And 255
            pos += n
        Loop Until pos >= payload.Length
        net.Write(packets.ToArray(), 0, CInt(packets.Length))
    End Sub

    ' SQL batches and RPC requests start with ALL_HEADERS; returns its length.
    Private Shared Function AllHeaders(d As Byte()) As Integer
        Return BitConverter.ToInt32(d, 0)
    End Function

    Private Sub Login(d As Byte())
        packetSize = Math.Max(512, Math.Min(BitConverter.ToInt32(d, 8), 32767))
        Dim db = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), 2 * BitConverter.ToUInt16(d, 70)).ToLowerInvariant()
        If db = "" Then db = "postgres"
        Try
            pg = Tsql.Open(pgBase, db)
        Catch ex As Exception
            ErrorToken("Cannot open database """ & db & """: " & Message(ex), 4060, 11)
            Done(&HFD, 2, 0, 0)
            Return
        End Try
        EnvChange(1, db, "master")
        Dim p = BeginToken(&HE3)
        w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        EndToken(p)
        p = BeginToken(&HAD)                                   ' LOGINACK: TDS 7.4, server version 15.0.2000
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BStr("sqlstub")
        w.Write(New Byte() {15, 0, 7, &HD0})
        EndToken(p)
        EnvChange(4, packetSize.ToString(), packetSize.ToString())
        Done(&HFD, 0, 0, 0)
    End Sub

    ' RPC: only sp_executesql, as SqlCommand sends a command with parameters.
    Private Sub Rpc(d As Byte())
        Dim r As New Reader With {.D = d, .P = AllHeaders(d)}
        Dim nameLength = r.U16()
        Dim proc = If(nameLength = &HFFFF, r.U16().ToString(), r.Str(nameLength))
        If proc <> "10" AndAlso Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("Could not find stored procedure '" & proc & "'.")
        End If
        r.U16()                                                ' option flags
        Dim sql As String = Nothing, args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.P < d.Length
            Dim name = r.Str(r.U8())
            r.U8()                                             ' status flags
            Dim value = r.Value()
            If sql Is Nothing Then
                sql = value                                    ' @stmt, then @params (the declarations)
            ElseIf name <> "" Then
                args(name.TrimStart("@"c)) = value
            End If
        End While
        Execute(sql, args, True)
    End Sub

    ' Runs a batch; an RPC's answer ends with DONEINPROC, RETURNSTATUS and DONEPROC.
    Private Sub Execute(sql As String, args As Dictionary(Of String, Object), inProc As Boolean)
        Dim tok = If(inProc, &HFF, &HFD), more = If(inProc, 1, 0), failed = False
        Try
            Dim statements = Tsql.Rewrite(sql, args)
            If statements.Count = 0 Then Done(tok, more, 0, 0)
            For i = 0 To statements.Count - 1
                RunStatement(statements(i), tok, If(i < statements.Count - 1, 1, more))
            Next
        Catch ex As Exception When TypeOf ex IsNot IOException
            failed = True
            ErrorToken(Message(ex))
            Done(tok, 2 Or more, 0, 0)
        End Try
        If inProc Then
            w.Write(CByte(&H79)) : w.Write(If(failed, 1, 0))
            Done(&HFE, If(failed, 2, 0), 0, 0)
        End If
    End Sub

    Private Sub RunStatement(sql As String, tok As Integer, more As Integer)
        Using batch As New NpgsqlBatch(pg) With {.Timeout = 0}
            Dim cmd As New NpgsqlBatchCommand(sql)
            batch.BatchCommands.Add(cmd)
            Using rd = batch.ExecuteReader()
                If rd.FieldCount > 0 Then
                    Dim rows = WriteResult(rd)
                    Done(tok, more Or &H10, &HC1, rows)        ' curcmd SELECT: ExecuteNonQuery gives -1
                    Return
                End If
            End Using
            Select Case cmd.StatementType
                Case StatementType.Insert : Done(tok, more Or &H10, &HC3, CLng(cmd.Rows))
                Case StatementType.Delete : Done(tok, more Or &H10, &HC4, CLng(cmd.Rows))
                Case StatementType.Update : Done(tok, more Or &H10, &HC5, CLng(cmd.Rows))
                Case StatementType.Select, StatementType.CreateTableAs : Done(tok, more Or &H10, 0, CLng(cmd.Rows))   ' SELECT ... INTO
                Case Else : Done(tok, more, 0, 0)                                                                ' DDL: -1
            End Select
        End Using
    End Sub

    ' COLMETADATA and the rows; the rows are read first, as some column sizes depend on them.
    Private Function WriteResult(rd As NpgsqlDataReader) As Integer
        Dim cols(rd.FieldCount - 1) As Col, rows As New List(Of Object())
        For i = 0 To cols.Length - 1
            cols(i) = New Col(rd, i)
        Next
        While rd.Read()
            Dim values(cols.Length - 1) As Object
            rd.GetValues(values)
            rows.Add(values)
        End While
        w.Write(CByte(&H81)) : w.Write(CUShort(cols.Length))
        For i = 0 To cols.Length - 1
            cols(i).Fit(rows, i)
            cols(i).WriteMeta(w)
            BStr(cols(i).Name)
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To cols.Length - 1
                cols(i).WriteValue(w, row(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Function Message(ex As Exception) As String
        Return If(TypeOf ex Is PostgresException, DirectCast(ex, PostgresException).MessageText, ex.Message)
    End Function

    Private Sub Done(tok As Integer, status As Integer, curCmd As Integer, count As Long)
        w.Write(CByte(tok)) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Sub ErrorToken(text As String, Optional number As Integer = 50000, Optional severity As Integer = 16)
        Dim p = BeginToken(&HAA)
        w.Write(number) : w.Write(CByte(1)) : w.Write(CByte(severity))
        If text.Length > 4000 Then text = text.Substring(0, 4000)
        w.Write(CUShort(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
        BStr("sqlstub") : BStr("") : w.Write(1)
        EndToken(p)
    End Sub

    Private Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim p = BeginToken(&HE3)
        w.Write(CByte(type)) : BStr(newValue) : BStr(oldValue)
        EndToken(p)
    End Sub

    ' A token with a 2-byte length: BeginToken writes the token and a place for the length.
    Private Function BeginToken(tok As Integer) As Long
        w.Write(CByte(tok)) : w.Write(CUShort(0))
        Return buf.Position
    End Function

    Private Sub EndToken(start As Long)
        Dim length = buf.Position - start
        buf.Position = start - 2 : w.Write(CUShort(length))
        buf.Position = buf.Length
    End Sub

    Private Sub BStr(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
End Class
