' Stand-in for Microsoft SQL Server, for this project's tests and tries only. It listens on
' 127.0.0.1 at the port given first, speaks the part of TDS that Mono's System.Data.SqlClient uses
' (PRELOGIN, LOGIN7 with any user, SQL batches, sp_executesql by RPC) and runs every statement as it
' is written on one SQLite database (Microsoft.Data.Sqlite), after the SQL scripts named after the
' port. Usage: SqlServer PORT [SCRIPT.sql ...]
Module Program

    Private ReadOnly Database As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal args As String())
        Database.Open()
        For Each script As String In args.Skip(1)
            Using command As New SqliteCommand(File.ReadAllText(script), Database)
                command.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1," & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thread As New Threading.Thread(Sub() Serve(client.GetStream()))
            thread.IsBackground = True
            thread.Start()
        Loop
    End Sub

    ''' <summary>Answers one client's messages until it goes away.</summary>
    Private Sub Serve(ByVal stream As NetworkStream)
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                Dim reply As New BinaryWriter(New MemoryStream)
                ' Any other packet type, such as an attention, gets an empty reply here instead of
                ' being acted on as SQL Server does.
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION (6 bytes at 11), ENCRYPTION (1 byte at 17) = not supported
                        reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        ' Any user and password are accepted and the LOGIN7 message is never read,
                        ' unlike SQL Server, which checks the login and rejects a bad one with an
                        ' error. The database is always reported as master, whatever the login
                        ' asks for.
                        WriteEnvChange(reply, 1, "master")
                        reply.Write(New Byte() {&HE3, 8, 0, 7, 5}) : reply.Write(Collation) : reply.Write(CByte(0))
                        WriteEnvChange(reply, 4, "4096")
                        reply.Write(CByte(&HAD)) : reply.Write(CShort(10 + 2 * 9)) : reply.Write(New Byte() {1, &H74, 0, 0, 4})
                        WriteBVarchar(reply, "SqlServer") : reply.Write(New Byte() {1, 0, 0, 0})
                        WriteDone(reply, 0, 0)
                    Case &H1 ' SQL batch: ALL_HEADERS, then the text
                        Dim skip As Integer = BitConverter.ToInt32(message, 0)
                        Run(Encoding.Unicode.GetString(message, skip, message.Length - skip), {}, reply)
                    Case &H3 ' RPC of sp_executesql
                        RunRpc(message, reply)
                End Select
                SendMessage(stream, CType(reply.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As IOException
            stream.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub SendMessage(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0, packetId As Integer = 1, last As Boolean
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, packetId And 255, 0})
            stream.Write(data, offset, size)
            offset += size
            packetId += 1
        Loop Until last
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, the declarations, then the named values (INTN or NVARCHAR).
    ''' </summary>
    Private Sub RunRpc(ByVal message As Byte(), ByVal reply As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4) ' rest of ALL_HEADERS
        r.ReadBytes(6) ' 0xFFFF, procedure id, option flags
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        Do While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status
            Dim value As Object
            If r.ReadByte() = &H26 Then
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : value = DBNull.Value
                    Case 1 : value = r.ReadByte()
                    Case 2 : value = r.ReadInt16()
                    Case 4 : value = r.ReadInt32()
                    Case Else : value = r.ReadInt64()
                End Select
            Else ' NVARCHAR: max length, collation, then the value (PLP when the max is 0xFFFF)
                Dim max As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If max < &HFFFF Then
                    Dim size As Integer = r.ReadUInt16()
                    value = If(size = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(size)))
                ElseIf r.ReadUInt64() = UInt64.MaxValue Then
                    value = DBNull.Value
                Else
                    Dim text As New MemoryStream
                    Dim chunk As Integer = r.ReadInt32()
                    Do While chunk > 0
                        text.Write(r.ReadBytes(chunk))
                        chunk = r.ReadInt32()
                    Loop
                    value = Encoding.Unicode.GetString(text.ToArray())
                End If
            End If
            parameters.Add(New KeyValuePair(Of String, Object)(name, value))
        Loop
        ' The declarations, the second parameter, are skipped, so each value keeps the type it
        ' arrived with instead of being converted to its declared type as SQL Server does.
        Run(parameters(0).Value, parameters.Skip(2), reply)
    End Sub

    ''' <summary>Runs the SQL on SQLite and writes its result sets, or its error.</summary>
    Private Sub Run(ByVal sql As String, ByVal parameters As IEnumerable(Of KeyValuePair(Of String, Object)), ByVal reply As BinaryWriter)
        Try
            ' All clients share one SQLite connection and take turns on it, so unlike SQL Server
            ' there are no separate sessions: temporary tables and open transactions are seen by
            ' every client.
            SyncLock Database
                Using command As New SqliteCommand(sql, Database)
                    For Each parameter In parameters
                        command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                    Next
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then WriteResult(reader, reply)
                        Loop While reader.NextResult()
                        ' Not marked as a SELECT (0xC1), so that SqlClient counts its rows as affected.
                        WriteDone(reply, If(reader.RecordsAffected < 0, 0, &H10), Math.Max(reader.RecordsAffected, 0), 0)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            reply.BaseStream.SetLength(0)
            reply.Write(CByte(&HAA)) : reply.Write(CShort(14 + 2 * ex.Message.Length))
            ' The error is always number 50000 with state 1 and severity 16, whatever failed,
            ' unlike SQL Server, which reports the number and severity of the actual error.
            reply.Write(50000) : reply.Write(New Byte() {1, 16}) : reply.Write(CShort(ex.Message.Length))
            reply.Write(Encoding.Unicode.GetBytes(ex.Message)) : reply.Write(New Byte() {0, 0}) : reply.Write(0)
            WriteDone(reply, 2, 0)
        End Try
    End Sub

    ''' <summary>
    ''' SQLite types each value, not the column: a column is bigint when all its values are integers,
    ''' float when all are numbers, else nvarchar.
    ''' </summary>
    Private Sub WriteResult(ByVal reader As SqliteDataReader, ByVal reply As BinaryWriter)
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        Loop
        Dim types(reader.FieldCount - 1) As Byte
        reply.Write(CByte(&H81)) : reply.Write(CShort(reader.FieldCount))
        For column As Integer = 0 To reader.FieldCount - 1
            Dim index As Integer = column
            Dim values = rows.Select(Function(row) row(index)).Where(Function(value) value IsNot DBNull.Value).ToList()
            types(column) = If(values.Count = 0, &HE7, If(values.All(Function(value) TypeOf value Is Long), &H26,
                            If(values.All(Function(value) TypeOf value Is Long OrElse TypeOf value Is Double), &H6D, &HE7)))
            reply.Write(0) : reply.Write(CShort(9)) : reply.Write(types(column))
            If types(column) = &HE7 Then reply.Write(CShort(8000)) : reply.Write(Collation) Else reply.Write(CByte(8))
            WriteBVarchar(reply, reader.GetName(column))
        Next
        For Each row As Object() In rows
            reply.Write(CByte(&HD1))
            For column As Integer = 0 To row.Length - 1
                If row(column) Is DBNull.Value Then
                    If types(column) = &HE7 Then reply.Write(UShort.MaxValue) Else reply.Write(CByte(0))
                ElseIf types(column) = &H26 Then
                    reply.Write(CByte(8)) : reply.Write(CLng(row(column)))
                ElseIf types(column) = &H6D Then
                    reply.Write(CByte(8)) : reply.Write(CDbl(row(column)))
                Else
                    Dim bytes As Byte() = Encoding.Unicode.GetBytes(row(column).ToString())
                    reply.Write(CShort(bytes.Length)) : reply.Write(bytes)
                End If
            Next
        Next
        WriteDone(reply, &H11, rows.Count)
    End Sub

    Private Sub WriteEnvChange(ByVal reply As BinaryWriter, ByVal type As Byte, ByVal value As String)
        reply.Write(CByte(&HE3)) : reply.Write(CShort(3 + 2 * value.Length)) : reply.Write(type)
        WriteBVarchar(reply, value) : reply.Write(CByte(0))
    End Sub

    Private Sub WriteBVarchar(ByVal reply As BinaryWriter, ByVal value As String)
        reply.Write(CByte(value.Length)) : reply.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Private Sub WriteDone(ByVal reply As BinaryWriter, ByVal status As Short, ByVal count As Long, Optional ByVal command As Short = &HC1)
        reply.Write(CByte(&HFD)) : reply.Write(status) : reply.Write(command) : reply.Write(count)
    End Sub

End Module
