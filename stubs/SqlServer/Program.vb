' Stand-in for Microsoft SQL Server, which can't be had on these machines; not part of the product.
' It speaks SQL Server's wire protocol (TDS 7.4) on localhost port 1433, as far as System.Data.SqlClient
' needs it for UDAserver.UDAs, and hands every statement to PostgreSQL through Npgsql: PostgreSQL does
' the real work, the cursors included. Where PostgreSQL runs comes from the usual PG environment
' variables (PGHOST, PGPORT, PGUSER); the database is the client's Initial Catalog.
Module Program
    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim session As New Session(listener.AcceptTcpClient().GetStream())
            Call New Thread(AddressOf session.Serve).Start()
        Loop
    End Sub
End Module

Class Session
    Const DoneToken = &HFD, DoneProcToken = &HFE
    ' SQL_Latin1_General_CP1_CI_AS, the collation of every text column and of the session.
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    ' Integers go as INTN and booleans as BITN, with these sizes; every other value as NVARCHAR text.
    Private Shared ReadOnly Sizes As New Dictionary(Of Type, Byte) From {
        {GetType(Boolean), 1}, {GetType(Short), 2}, {GetType(Integer), 4}, {GetType(Long), 8}}
    Private ReadOnly Net As NetworkStream
    Private PacketSize As Integer = 4096
    Private Pg As NpgsqlConnection
    Private Transaction As NpgsqlTransaction
    Private Cursors As Integer

    Sub New(net As NetworkStream)
        Me.Net = net
    End Sub

    Sub Serve()
        Try
            Do
                Dim data As Byte() = Nothing
                Select Case ReadMessage(data)
                    Case &H12 : Send({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2}) ' PRELOGIN: no encryption
                    Case &H10 : Login(data)
                    Case 1 : Execute(Encoding.Unicode.GetString(data).Substring(BitConverter.ToInt32(data, 0) \ 2), Nothing, DoneToken) ' SQL batch
                    Case 3 : Rpc(data)
                End Select
            Loop
        Catch ex As IOException
        Finally
            EndCursors()
            Pg?.Dispose()
            Net.Dispose()
        End Try
    End Sub

    ' One message from the client, however many packets it takes; returns its type.
    Function ReadMessage(ByRef data As Byte()) As Byte
        Dim message As New MemoryStream, header(7) As Byte
        Do
            Net.ReadExactly(header, 0, 8)
            If (header(1) And 8) <> 0 Then EndCursors() ' SqlClient resets a pooled connection taken again
            Dim part(header(2) * 256 + header(3) - 9) As Byte
            Net.ReadExactly(part, 0, part.Length)
            message.Write(part, 0, part.Length)
        Loop While (header(1) And 1) = 0
        data = message.ToArray()
        Return header(0)
    End Function

    ' A reply, in packets no longer than the packet size agreed at login.
    Sub Send(payload As Byte())
        Dim at = 0, id = 1, last = False
        Do
            Dim length = Math.Min(PacketSize - 8, payload.Length - at)
            last = at + length = payload.Length
            Net.Write(New Byte() {4, If(last, 1, 0), (length + 8) >> 8, (length + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            Net.Write(payload, at, length)
            at += length : id += 1
        Loop Until last
    End Sub

    Sub Send(reply As BinaryWriter)
        Send(CType(reply.BaseStream, MemoryStream).ToArray())
    End Sub

    ' LOGIN7: any login is taken; the session opens the database that it names on PostgreSQL.
    Sub Login(data As Byte())
        PacketSize = BitConverter.ToInt32(data, 8)
        Dim database = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), 2 * BitConverter.ToUInt16(data, 70))
        Pg = New NpgsqlConnection($"Host={Environ("PGHOST")};Port={Environ("PGPORT")};Username={Environ("PGUSER")};Database={database}")
        Pg.Open()
        Dim reply As New BinaryWriter(New MemoryStream)
        Token(reply, &HE3, Concat({1}, BVarChar(database), {0}))
        Token(reply, &HE3, Concat({4}, BVarChar(CStr(PacketSize)), {0}))
        Token(reply, &HE3, Concat({7, 5}, Collation, {0}))
        Token(reply, &HAD, Concat({1, &H74, 0, 0, 4}, BVarChar("PostgreSQL"), {15, 0, 0, 0}))
        Done(reply, DoneToken, 0, 0)
        Send(reply)
    End Sub

    ' RPC: SqlClient sends a command with parameters as sp_executesql, with the statement, the list
    ' of parameters, then each parameter by name.
    Sub Rpc(data As Byte())
        Dim at = BitConverter.ToInt32(data, 0)
        Dim nameLength = BitConverter.ToUInt16(data, at)
        at += If(nameLength = &HFFFF, 4, 2 + 2 * nameLength) + 2 ' the procedure, its options
        Dim values As New List(Of NpgsqlParameter)
        While at < data.Length
            Dim name = Encoding.Unicode.GetString(data, at + 1, 2 * data(at))
            at += 2 + 2 * data(at) ' the name, the status
            values.Add(New NpgsqlParameter(name, ReadValue(data, at)))
        End While
        Execute(CStr(values(0).Value), values.Skip(2).ToList(), DoneProcToken)
    End Sub

    ' A parameter's value, as SqlClient sends those that this stand-in returns: INTN, BITN or NVARCHAR.
    Function ReadValue(data As Byte(), ByRef at As Integer) As Object
        If data(at) = &HE7 Then
            Dim length = BitConverter.ToUInt16(data, at + 8)
            at += 10
            If length = &HFFFF Then Return DBNull.Value
            at += length
            Return Encoding.Unicode.GetString(data, at - length, length)
        End If
        Dim size = data(at + 2)
        at += 3 + size
        Select Case size
            Case 0 : Return DBNull.Value
            Case 1 : Return data(at - 1) <> 0
            Case 2 : Return BitConverter.ToInt16(data, at - 2)
            Case 4 : Return BitConverter.ToInt32(data, at - 4)
            Case Else : Return BitConverter.ToInt64(data, at - 8)
        End Select
    End Function

    ' Runs one batch on PostgreSQL, with the library's cursor statements turned into PostgreSQL's.
    ' Its cursors live only inside a transaction, which stays open while any cursor is; a savepoint
    ' keeps a failed statement from ending them.
    Sub Execute(sql As String, parameters As List(Of NpgsqlParameter), final As Integer)
        Dim opens = Regex.Match(sql, "^\s*DECLARE\s+(\w+)\s+CURSOR\b.*?\bFOR\s+(.*)\s+OPEN\s+\1\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim closes = Regex.Match(sql, "^\s*CLOSE\s+(\w+)\s+DEALLOCATE\s+\1\s*$", RegexOptions.IgnoreCase)
        If opens.Success Then
            sql = "DECLARE " & opens.Groups(1).Value & " SCROLL CURSOR FOR " & opens.Groups(2).Value
            If Transaction Is Nothing Then Transaction = Pg.BeginTransaction()
        ElseIf closes.Success Then
            sql = "CLOSE " & closes.Groups(1).Value
        End If
        Transaction?.Save("batch")
        Dim reply As New BinaryWriter(New MemoryStream)
        Try
            Using command As New NpgsqlCommand(sql, Pg)
                If parameters IsNot Nothing Then command.Parameters.AddRange(parameters.ToArray())
                Using reader = command.ExecuteReader()
                    Dim results = 0
                    Do
                        If reader.FieldCount > 0 Then WriteResult(reply, reader) : results += 1
                    Loop While reader.NextResult()
                    Dim count = If(results = 0, reader.RecordsAffected, -1)
                    Done(reply, final, If(count < 0, 0, &H10), Math.Max(count, 0))
                End Using
            End Using
            Transaction?.Release("batch")
            Cursors += If(opens.Success, 1, 0) - If(closes.Success, 1, 0)
        Catch ex As Exception
            Transaction?.Rollback("batch")
            Dim message = If(TryCast(ex, PostgresException)?.MessageText, ex.Message)
            reply = New BinaryWriter(New MemoryStream)
            Token(reply, &HAA, Concat(BitConverter.GetBytes(50000), {1, 16}, BitConverter.GetBytes(CUShort(message.Length)),
                                      Encoding.Unicode.GetBytes(message), {0, 0}, BitConverter.GetBytes(1)))
            Done(reply, final, 2, 0)
        End Try
        If Cursors = 0 Then EndCursors()
        Send(reply)
    End Sub

    ' What is written stays, as on SQL Server, once the last cursor has closed or the client goes.
    Sub EndCursors()
        Transaction?.Commit()
        Transaction = Nothing
        Cursors = 0
    End Sub

    ' One result: COLMETADATA, a ROW for each row and DONE with the count.
    Sub WriteResult(w As BinaryWriter, reader As NpgsqlDataReader)
        Dim size As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            If Sizes.TryGetValue(reader.GetFieldType(i), size) Then
                w.Write(New Byte() {If(size = 1, &H68, &H26), size})
            Else
                w.Write(Concat({&HE7, &H40, &H1F}, Collation))
            End If
            w.Write(BVarChar(reader.GetName(i)))
        Next
        Dim count = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                Dim value = reader.GetValue(i), isNumber = Sizes.TryGetValue(reader.GetFieldType(i), size)
                If IsDBNull(value) Then
                    w.Write(If(isNumber, New Byte() {0}, New Byte() {&HFF, &HFF}))
                ElseIf isNumber Then
                    w.Write(size)
                    w.Write(BitConverter.GetBytes(CLng(value)), 0, size)
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                    w.Write(CUShort(text.Length))
                    w.Write(text)
                End If
            Next
            count += 1
        End While
        Done(w, DoneToken, &H11, count, &HC1)
    End Sub

    Sub Done(w As BinaryWriter, token As Integer, status As Integer, count As Long, Optional command As Integer = 0)
        w.Write(CByte(token))
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Sub Token(w As BinaryWriter, type As Integer, body As Byte())
        w.Write(CByte(type))
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Function BVarChar(text As String) As Byte()
        Return Concat({CByte(text.Length)}, Encoding.Unicode.GetBytes(text))
    End Function

    Function Concat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(part) part).ToArray()
    End Function
End Class
