' Stand-in for SQL Server, which cannot be had here. A small TDS 7.4 server on the loopback address
' (port from the first argument, 0 = any free one; the port in use is printed on the first line) that
' runs every batch in SQLite, one in-memory database per database name, and sends back the result
' sets, row counts and errors. It speaks only what Mono's managed SqlClient uses: PRELOGIN (answered
' "encryption not supported", so the session stays plain), LOGIN7, SQL batches (with `use [x]`), RPC
' to sp_executesql, transaction requests and attention. Result columns are INT, BIGINT, FLOAT or
' NVARCHAR(4000).
Module TdsServer
    Private ReadOnly Databases As New System.Collections.Generic.Dictionary(Of String, Mono.Data.Sqlite.SqliteConnection)(System.StringComparer.OrdinalIgnoreCase)
    ''' <summary>The collation sent with every NVARCHAR (Latin1, case-insensitive).</summary>
    Private ReadOnly Collation() As Byte = {9, 4, &HD0, 0, &H34}

    Private Class Session
        Public Stream As System.IO.Stream
        Public Database As String = "master"
        Public LoginDatabase As String = "master"
        Public ReadOnly Out As New System.IO.MemoryStream()
        Public ReadOnly W As New System.IO.BinaryWriter(Out)
    End Class

    Sub Main(ByVal args() As String)
        Dim listener As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        System.Console.WriteLine(CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port)
        Do
            Dim client As System.Net.Sockets.TcpClient = listener.AcceptTcpClient()
            Dim worker As New System.Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As System.Net.Sockets.TcpClient)
        Dim s As New Session With {.Stream = client.GetStream()}
        Try
            Do
                Dim type As Integer = 0
                Dim status As Integer = 0
                Dim data() As Byte = ReadMessage(s.Stream, type, status)
                If data Is Nothing Then Exit Do
                ' A pooled connection taken again asks for a reset: back to the login's database.
                If (status And &H18) <> 0 Then s.Database = s.LoginDatabase
                Dim r As New System.IO.BinaryReader(New System.IO.MemoryStream(data))
                Select Case type
                    Case &H12
                        ' PRELOGIN: version 16.0, encryption 2 (not supported), instance ok, no MARS.
                        s.W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10
                        Login(s, data)
                    Case 1
                        SkipHeaders(r)
                        Run(s, System.Text.Encoding.Unicode.GetString(r.ReadBytes(data.Length)), New System.Collections.Generic.List(Of Mono.Data.Sqlite.SqliteParameter)())
                    Case 3
                        Rpc(s, r)
                    Case &HE
                        Transaction(s, r)
                    Case 6
                        Done(s, &H20, 0, 0)
                End Select
                Send(s)
            Loop
        Catch ex As System.Exception
            ' The client left or sent what the stand-in does not speak: the connection ends.
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked last; Nothing when the client left.</summary>
    Private Function ReadMessage(ByVal stream As System.IO.Stream, ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim body As New System.IO.MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            status = status Or header(1)
            Dim part(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, part) Then Return Nothing
            body.Write(part, 0, part.Length)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Function ReadFull(ByVal stream As System.IO.Stream, ByVal buffer() As Byte) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim n As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If n = 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    ''' <summary>Sends what the session wrote as one reply (packet type 4) in packets of 4096 bytes.</summary>
    Private Sub Send(ByVal s As Session)
        Dim data() As Byte = s.Out.ToArray()
        s.Out.SetLength(0)
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim size As Integer = System.Math.Min(4088, data.Length - offset)
            Dim last As Integer = If(offset + size = data.Length, 1, 0)
            s.Stream.Write(New Byte() {4, CByte(last), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(packet And 255), 0}, 0, 8)
            s.Stream.Write(data, offset, size)
            offset += size
            packet += 1
        Loop Until offset = data.Length
    End Sub

    Private Sub SkipHeaders(ByVal r As System.IO.BinaryReader)
        r.BaseStream.Position = r.ReadUInt32()
    End Sub

    Private Function BVarChar(ByVal text As String) As Byte()
        Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(text)
        Dim result(bytes.Length) As Byte
        result(0) = CByte(text.Length)
        bytes.CopyTo(result, 1)
        Return result
    End Function

    Private Sub Token(ByVal s As Session, ByVal tokenType As Byte, ByVal ParamArray parts()() As Byte)
        s.W.Write(tokenType)
        s.W.Write(CUShort(parts.Sum(Function(p) p.Length)))
        For Each p As Byte() In parts
            s.W.Write(p)
        Next
    End Sub

    Private Sub Done(ByVal s As Session, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        s.W.Write(CByte(&HFD))
        s.W.Write(CUShort(status))
        s.W.Write(CUShort(command))
        s.W.Write(count)
    End Sub

    Private Sub DatabaseChange(ByVal s As Session, ByVal name As String)
        Token(s, &HE3, New Byte() {1}, BVarChar(name), BVarChar(s.Database))
        s.Database = name
    End Sub

    Private Sub Login(ByVal s As Session, ByVal data() As Byte)
        ' The login name and password are never checked here, unlike SQL Server, which refuses a
        ' login it does not know.
        Dim name As String = System.Text.Encoding.Unicode.GetString(data, System.BitConverter.ToUInt16(data, 68), System.BitConverter.ToUInt16(data, 70) * 2)
        If name <> "" Then s.LoginDatabase = name
        DatabaseChange(s, s.LoginDatabase)
        Token(s, &HE3, New Byte() {7, 5}, Collation, New Byte() {0})
        Token(s, &HAD, New Byte() {1, &H74, 0, 0, 4}, BVarChar("TdsServer"), New Byte() {16, 0, 0, 0})
        Token(s, &HE3, New Byte() {4}, BVarChar("4096"), BVarChar("4096"))
        Done(s, 0, 0, 0)
    End Sub

    ''' <summary>An RPC to sp_executesql: the statement, the declarations, then the named values.</summary>
    Private Sub Rpc(ByVal s As Session, ByVal r As System.IO.BinaryReader)
        SkipHeaders(r)
        Dim nameLength As Integer = r.ReadUInt16()
        ' The procedure's name or number is skipped, so any RPC runs as sp_executesql would, where
        ' SQL Server runs the procedure it names.
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2))
        r.ReadUInt16()
        Dim parameters As New System.Collections.Generic.List(Of Mono.Data.Sqlite.SqliteParameter)()
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = System.Text.Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            parameters.Add(New Mono.Data.Sqlite.SqliteParameter(name, ReadValue(r)))
        End While
        Run(s, CStr(parameters(0).Value), parameters.Skip(2).ToList())
    End Sub

    Private Function ReadValue(ByVal r As System.IO.BinaryReader) As Object
        Dim type As Integer = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D
                ' INTN, BITN, FLTN: the maximum length, then the length (0 = NULL) and the value.
                r.ReadByte()
                Dim b() As Byte = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return System.DBNull.Value
                If type = &H6D Then Return If(b.Length = 4, System.BitConverter.ToSingle(b, 0), System.BitConverter.ToDouble(b, 0))
                If b.Length = 8 Then Return System.BitConverter.ToInt64(b, 0)
                If b.Length = 4 Then Return System.BitConverter.ToInt32(b, 0)
                If b.Length = 2 Then Return System.BitConverter.ToInt16(b, 0)
                Return CInt(b(0))
            Case &HE7, &HEF
                ' NVARCHAR / NCHAR; a maximum length of &HFFFF means NVARCHAR(MAX), sent in chunks.
                Dim max As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As New System.IO.MemoryStream()
                If max = &HFFFF Then
                    If r.ReadUInt64() = System.UInt64.MaxValue Then Return System.DBNull.Value
                    Dim chunk As Integer = r.ReadInt32()
                    While chunk > 0
                        bytes.Write(r.ReadBytes(chunk), 0, chunk)
                        chunk = r.ReadInt32()
                    End While
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return System.DBNull.Value
                    bytes.Write(r.ReadBytes(length), 0, length)
                End If
                Return System.Text.Encoding.Unicode.GetString(bytes.ToArray())
        End Select
        ' Types SQL Server accepts beyond these, such as datetime or decimal, throw here and so
        ' end the connection in Serve.
        Throw New System.NotSupportedException("Parameter type " & type & " is not supported by the stand-in.")
    End Function

    ''' <summary>Transaction requests: 5 begins, 7 commits, 8 rolls back; each answered with its change token.</summary>
    Private Sub Transaction(ByVal s As Session, ByVal r As System.IO.BinaryReader)
        SkipHeaders(r)
        Dim kind As Integer = r.ReadUInt16()
        ' Every transaction gets the same descriptor, where SQL Server gives each transaction its
        ' own.
        Dim id() As Byte = {8, 1, 0, 0, 0, 0, 0, 0, 0}
        Dim statement As String = If(kind = 5, "BEGIN", If(kind = 7, "COMMIT", If(kind = 8, "ROLLBACK", "")))
        If statement <> "" Then
            Dim db As Mono.Data.Sqlite.SqliteConnection = GetDatabase(s.Database)
            ' All sessions share one SQLite connection per database, so a transaction begun by one
            ' session also takes in the others' statements there; in SQL Server each session has
            ' its own.
            SyncLock db
                Using command As New Mono.Data.Sqlite.SqliteCommand(statement, db)
                    command.ExecuteNonQuery()
                End Using
            End SyncLock
            If kind = 5 Then
                Token(s, &HE3, New Byte() {8}, id, New Byte() {0})
            Else
                Token(s, &HE3, New Byte() {CByte(kind + 2), 0}, id)
            End If
        End If
        Done(s, 0, 0, 0)
    End Sub

    Private Function GetDatabase(ByVal name As String) As Mono.Data.Sqlite.SqliteConnection
        SyncLock Databases
            ' A database name not seen before quietly gets a new, empty database, where SQL Server
            ' reports that the database cannot be opened.
            If Not Databases.ContainsKey(name) Then
                Dim db As New Mono.Data.Sqlite.SqliteConnection("Data Source=:memory:")
                db.Open()
                Databases(name) = db
            End If
            Return Databases(name)
        End SyncLock
    End Function

    ''' <summary>Runs a batch in the session's database and writes its result sets, row count or error.</summary>
    Private Sub Run(ByVal s As Session, ByVal sql As String, ByVal parameters As System.Collections.Generic.List(Of Mono.Data.Sqlite.SqliteParameter))
        ' Only a batch that is nothing but a use statement switches database; SQL Server also
        ' takes USE among other statements of a batch, which here go to SQLite unchanged.
        Dim use As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sql, "^\s*use\s+\[?([^\]]*?)\]?\s*;?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If use.Success Then
            DatabaseChange(s, use.Groups(1).Value)
            Done(s, 0, 0, 0)
            Return
        End If
        Dim db As Mono.Data.Sqlite.SqliteConnection = GetDatabase(s.Database)
        SyncLock db
            Try
                Using command As New Mono.Data.Sqlite.SqliteCommand(sql, db)
                    command.Parameters.AddRange(parameters.ToArray())
                    Using reader As Mono.Data.Sqlite.SqliteDataReader = command.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then WriteResult(s, reader)
                        Loop While reader.NextResult()
                        Done(s, If(reader.RecordsAffected >= 0, &H10, 0), 0, System.Math.Max(reader.RecordsAffected, 0))
                    End Using
                End Using
            Catch ex As System.Exception
                ' ERROR token: number 50000, state 1, class 16, the message, server, procedure, line.
                Dim e As New System.IO.MemoryStream()
                Dim w As New System.IO.BinaryWriter(e)
                ' Every failure is error 50000, class 16, where SQL Server sends each error's own
                ' number and severity.
                w.Write(50000)
                w.Write(New Byte() {1, 16})
                w.Write(CUShort(ex.Message.Length))
                w.Write(System.Text.Encoding.Unicode.GetBytes(ex.Message))
                w.Write(BVarChar("TdsServer"))
                w.Write(BVarChar(""))
                w.Write(1)
                Token(s, &HAA, e.ToArray())
                Done(s, 2, 0, 0)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' One result set: each column takes the type of its values (INT, BIGINT, FLOAT, else NVARCHAR;
    ''' mixed or only NULL values give NVARCHAR), then the rows and a DONE with the row count.
    ''' </summary>
    Private Sub WriteResult(ByVal s As Session, ByVal reader As Mono.Data.Sqlite.SqliteDataReader)
        Dim rows As New System.Collections.Generic.List(Of Object())()
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim kinds(reader.FieldCount - 1) As Integer
        s.W.Write(CByte(&H81))
        s.W.Write(CUShort(reader.FieldCount))
        For c As Integer = 0 To reader.FieldCount - 1
            kinds(c) = -1
            For Each row As Object() In rows
                If Not TypeOf row(c) Is System.DBNull Then
                    Dim kind As Integer = If(TypeOf row(c) Is Integer OrElse TypeOf row(c) Is Short OrElse TypeOf row(c) Is Byte, 4, If(TypeOf row(c) Is Long, 8, If(TypeOf row(c) Is Double OrElse TypeOf row(c) Is Single OrElse TypeOf row(c) Is Decimal, 9, 0)))
                    kinds(c) = If(kinds(c) = -1 OrElse kinds(c) = kind, kind, 0)
                End If
            Next
            kinds(c) = System.Math.Max(kinds(c), 0)
            s.W.Write(0)
            s.W.Write(CUShort(1))
            s.W.Write(If(kinds(c) = 0, New Byte() {&HE7, &H40, &H1F}.Concat(Collation).ToArray(), New Byte() {CByte(If(kinds(c) = 9, &H6D, &H26)), CByte(If(kinds(c) = 4, 4, 8))}))
            s.W.Write(BVarChar(reader.GetName(c)))
        Next
        For Each row As Object() In rows
            s.W.Write(CByte(&HD1))
            For c As Integer = 0 To row.Length - 1
                If TypeOf row(c) Is System.DBNull Then
                    If kinds(c) = 0 Then s.W.Write(CUShort(&HFFFF)) Else s.W.Write(CByte(0))
                ElseIf kinds(c) = 0 Then
                    Dim text() As Byte = System.Text.Encoding.Unicode.GetBytes(System.Convert.ToString(row(c), System.Globalization.CultureInfo.InvariantCulture))
                    s.W.Write(CUShort(text.Length))
                    s.W.Write(text)
                ElseIf kinds(c) = 4 Then
                    s.W.Write(CByte(4))
                    s.W.Write(System.Convert.ToInt32(row(c)))
                ElseIf kinds(c) = 8 Then
                    s.W.Write(CByte(8))
                    s.W.Write(System.Convert.ToInt64(row(c)))
                Else
                    s.W.Write(CByte(8))
                    s.W.Write(System.Convert.ToDouble(row(c)))
                End If
            Next
        Next
        Done(s, &H11, &HC1, rows.Count)
    End Sub
End Module
