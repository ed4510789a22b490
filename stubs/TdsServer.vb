''' <summary>
''' STAND-IN for SQL Server, which cannot be had here. A small TDS 7.4 server that speaks just
''' enough of SQL Server's protocol for ADServerNET's SqlClient and hands each request on to
''' PostgreSQL, where stubs/wms.sql holds the WMS database's tables and procedures.
''' Usage: TdsServer.exe listen-address port postgres-host
''' </summary>
Module TdsServer
    Dim PostgresHost As String
    ' Latin1_General_CI_AS, sent with the login and with every string column.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ReadOnly CallForm As New Regex("^\s*([A-Za-z_][\w.]*)((?:\s*,?\s*(?:'(?:[^']|'')*'|-?[\d.]+|null))*)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ReadOnly TopForm As New Regex("^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Sub Main(ByVal args() As String)
        PostgresHost = args(2)
        Dim listener As New TcpListener(IPAddress.Parse(args(0)), CInt(args(1)))
        listener.Start()
        Console.WriteLine("TDS stand-in listening on " & args(0) & ":" & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' One client connection, with its own PostgreSQL connection opened at LOGIN7.
    ''' </summary>
    Sub Serve(ByVal client As TcpClient)
        Dim pg As NpgsqlConnection = Nothing
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim packetType As Byte
                    Dim message As Byte() = ReadMessage(stream, packetType)
                    If message Is Nothing Then Exit Do
                    Select Case packetType
                        Case &H12
                            SendMessage(stream, PreloginReply())
                        Case &H10
                            pg = Login(message)
                            If pg Is Nothing Then
                                SendMessage(stream, ErrorReply(18456, "Login failed.", &HFD))
                                Exit Do
                            End If
                            SendMessage(stream, LoginReply(pg.Database))
                        Case &H1
                            Dim text As String = Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message))
                            SendMessage(stream, Execute(pg, Translate(text), New List(Of Object), &HFD))
                        Case &H3
                            Dim sql As String = Nothing
                            Dim values As List(Of Object) = ReadRpc(message, sql)
                            SendMessage(stream, Execute(pg, sql, values, &HFE))
                        Case &H6
                            SendMessage(stream, Done(&HFD, &H20, 0))
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("TDS stand-in connection closed: " & ex.Message)
        Finally
            If pg IsNot Nothing Then pg.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end of message. Nothing when the
    ''' client has closed the connection.
    ''' </summary>
    Function ReadMessage(ByVal stream As NetworkStream, ByRef packetType As Byte) As Byte()
        Dim message As New IO.MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExact(stream, header) Then Return Nothing
            packetType = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExact(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Function ReadExact(ByVal stream As NetworkStream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most 4096 bytes.
    ''' </summary>
    Sub SendMessage(ByVal stream As NetworkStream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) \ 256)
            packet(3) = CByte((size + 8) Mod 256)
            packet(6) = packetId
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Version 15.0, encryption not supported (else the client starts TLS), no instance, no MARS.
    ''' </summary>
    Function PreloginReply() As Byte()
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                           15, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    ''' <summary>
    ''' Opens PostgreSQL with the LOGIN7 user, password and database. Nothing when it refuses.
    ''' </summary>
    Function Login(ByVal message As Byte()) As NpgsqlConnection
        Dim builder As New NpgsqlConnectionStringBuilder()
        builder.Host = PostgresHost
        builder.Username = LoginField(message, 40)
        ' The password travels with each byte's nibbles swapped and then XORed with A5.
        Dim password As Byte() = Encoding.Unicode.GetBytes(LoginField(message, 44))
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = password(i) Xor &HA5
            password(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        builder.Password = Encoding.Unicode.GetString(password)
        builder.Database = LoginField(message, 68)
        Dim pg As New NpgsqlConnection(builder.ConnectionString)
        Try
            pg.Open()
            Return pg
        Catch ex As Exception
            Console.WriteLine("TDS stand-in login refused: " & ex.Message)
            pg.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A LOGIN7 text field, found by its offset and length in characters at the given position.
    ''' </summary>
    Function LoginField(ByVal message As Byte(), ByVal position As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, position), 2 * BitConverter.ToUInt16(message, position + 2))
    End Function

    Function LoginReply(ByVal database As String) As Byte()
        Dim tokens As New IO.MemoryStream()
        Dim w As New IO.BinaryWriter(tokens)
        Dim name As Byte() = Encoding.Unicode.GetBytes(database)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + name.Length)) : w.Write(CByte(1))
        w.Write(CByte(database.Length)) : w.Write(name) : w.Write(CByte(0))
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7))
        w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim program As Byte() = Encoding.Unicode.GetBytes("SQL Server")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + program.Length)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4}) : w.Write(CByte(10)) : w.Write(program)
        w.Write(New Byte() {15, 0, 0, 0})
        w.Write(Done(&HFD, 0, 0))
        Return tokens.ToArray()
    End Function

    ''' <summary>
    ''' Length of the ALL_HEADERS block that starts every batch and RPC.
    ''' </summary>
    Function HeadersLength(ByVal message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    ''' <summary>
    ''' Rewrites the T-SQL forms the service sends: N'...' literals become plain ones, SELECT TOP n
    ''' becomes LIMIT n, and a bare procedure name with its arguments becomes a call of that
    ''' function. Anything else goes on as it is.
    ''' </summary>
    Function Translate(ByVal sql As String) As String
        sql = Regex.Replace(sql, "'(?:[^']|'')*'|(?<!\w)N(?=')", Function(m) If(m.Value = "N", "", m.Value))
        Dim top As Match = TopForm.Match(sql)
        If top.Success Then Return "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
        Dim procedureCall As Match = CallForm.Match(sql)
        If procedureCall.Success Then
            Return "SELECT * FROM " & procedureCall.Groups(1).Value & "(" & procedureCall.Groups(2).Value & ")"
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Reads an RPC request's procedure name and its string parameters, and gives the call in
    ''' PostgreSQL's named notation, $1 for the first value and so on.
    ''' </summary>
    Function ReadRpc(ByVal message As Byte(), ByRef sql As String) As List(Of Object)
        Dim r As New IO.BinaryReader(New IO.MemoryStream(message))
        r.BaseStream.Position = HeadersLength(message)
        Dim procedure As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadUInt16()))
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim arguments As New List(Of String)
        While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            r.ReadByte()
            Dim dataType As Byte = r.ReadByte()
            If dataType <> &HE7 AndAlso dataType <> &HA7 Then
                Throw New NotSupportedException("parameter type " & dataType)
            End If
            Dim maxLength As Integer = r.ReadUInt16()
            r.ReadBytes(5)
            Dim data As Byte() = Nothing
            If maxLength = &HFFFF Then
                If r.ReadUInt64() <> UInt64.MaxValue Then
                    Dim chunks As New IO.MemoryStream()
                    Dim size As Integer = r.ReadInt32()
                    While size > 0
                        chunks.Write(r.ReadBytes(size), 0, size)
                        size = r.ReadInt32()
                    End While
                    data = chunks.ToArray()
                End If
            Else
                Dim size As Integer = r.ReadUInt16()
                If size <> &HFFFF Then data = r.ReadBytes(size)
            End If
            If data Is Nothing Then
                values.Add(DBNull.Value)
            ElseIf dataType = &HE7 Then
                values.Add(Encoding.Unicode.GetString(data))
            Else
                values.Add(Encoding.Default.GetString(data))
            End If
            arguments.Add(name.TrimStart("@"c) & " => $" & values.Count)
        End While
        sql = "SELECT * FROM " & procedure & "(" & String.Join(", ", arguments) & ")"
        Return values
    End Function

    ''' <summary>
    ''' Runs the statement on PostgreSQL and answers with its result sets as nullable NVARCHAR(MAX)
    ''' columns, or with PostgreSQL's error as an ERROR token. A void function's empty row is not
    ''' sent. doneToken is DONE for a batch and DONEPROC for an RPC.
    ''' </summary>
    Function Execute(ByVal pg As NpgsqlConnection, ByVal sql As String, ByVal values As List(Of Object), ByVal doneToken As Byte) As Byte()
        Dim tokens As New IO.MemoryStream()
        Dim w As New IO.BinaryWriter(tokens)
        Try
            Using command As New NpgsqlCommand(sql, pg)
                command.CommandTimeout = 0
                For Each value As Object In values
                    command.Parameters.Add(New NpgsqlParameter() With {.Value = value})
                Next
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 AndAlso reader.GetDataTypeName(0) <> "void" Then
                            WriteResult(w, reader, If(doneToken = &HFE, CByte(&HFF), CByte(&HFD)))
                        End If
                    Loop While reader.NextResult()
                End Using
            End Using
            w.Write(Done(doneToken, 0, 0))
            Return tokens.ToArray()
        Catch ex As Exception
            Return ErrorReply(50000, ex.Message, doneToken)
        End Try
    End Function

    Sub WriteResult(ByVal w As IO.BinaryWriter, ByVal reader As NpgsqlDataReader, ByVal doneToken As Byte)
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            w.Write(0UI) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF))
            w.Write(Collation) : WriteText(w, reader.GetName(i))
        Next
        Dim rows As Long = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                If reader.IsDBNull(i) Then
                    w.Write(UInt64.MaxValue)
                Else
                    Dim data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                    w.Write(0)
                End If
            Next
            rows += 1
        End While
        ' DONEINPROC after a procedure's result set, DONE after a batch's: more follows, with a count.
        w.Write(Done(doneToken, &H11, rows))
    End Sub

    Sub WriteText(ByVal w As IO.BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Function Done(ByVal token As Byte, ByVal status As UShort, ByVal rows As Long) As Byte()
        Dim tokens As New IO.MemoryStream()
        Dim w As New IO.BinaryWriter(tokens)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
        Return tokens.ToArray()
    End Function

    ''' <summary>
    ''' An ERROR token of severity 16 and a closing DONE with its error bit, which SqlClient turns
    ''' into a SqlException.
    ''' </summary>
    Function ErrorReply(ByVal number As Integer, ByVal message As String, ByVal doneToken As Byte) As Byte()
        Dim tokens As New IO.MemoryStream()
        Dim w As New IO.BinaryWriter(tokens)
        Dim text As Byte() = Encoding.Unicode.GetBytes(message)
        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length))
        w.Write(number) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(text)
        w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(0)
        w.Write(Done(doneToken, 2, 0))
        Return tokens.ToArray()
    End Function
End Module
