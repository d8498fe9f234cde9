' Stand-in for SQL Server, not the real server: it listens on 127.0.0.1 at the port given first on
' its command line, speaks the part of TDS 7.4 that System.Data.SqlClient uses for ixvoZo, and runs
' each statement on one in-memory SQLite database loaded from the .sql files named after the port.
' Every column goes back as nvarchar text.
Module SqlServerStandIn
    ''' <summary>
    ''' Each client is served on its own thread, but all threads share the one SQLite connection
    ''' under a lock, so statements run one at a time and in SQLite's dialect, unlike SQL Server,
    ''' which runs T-SQL concurrently.
    ''' </summary>
    ReadOnly Db As New SqliteConnection("Data Source=:memory:")
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}

    Sub Main(args As String())
        Db.Open()
        For Each sqlFile In args.Skip(1)
            Using load As New SqliteCommand(File.ReadAllText(sqlFile), Db)
                load.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1," & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 : Send(stream, PreloginReply())
                        Case &H10 : Send(stream, LoginReply())
                        Case 1 ' SQL batch: ALL_HEADERS, then the text
                            Dim skip = BitConverter.ToInt32(message, 0)
                            Send(stream, Execute(New SqliteCommand(Encoding.Unicode.GetString(message, skip, message.Length - skip), Db)))
                        Case 3 : Send(stream, Execute(RpcCommand(message)))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header As Byte()
        Do
            header = ReadExactly(stream, 8)
            type = header(0)
            Dim body = ReadExactly(stream, header(2) * 256 + header(3) - 8)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim read = stream.Read(buffer, done, count - done)
            If read = 0 Then Throw New EndOfStreamException()
            done += read
        End While
        Return buffer
    End Function

    Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0, id = 1
        Do
            Dim size = Math.Min(4088, payload.Length - offset)
            Dim last = offset + size = payload.Length
            Dim header As Byte() = {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            id += 1
        Loop Until offset = payload.Length
    End Sub

    ' PRELOGIN options VERSION, ENCRYPTION (2: not supported, so no TLS), INSTOPT, THREADID and MARS.
    Function PreloginReply() As Byte()
        Dim values = {New Byte() {15, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim reply As New List(Of Byte)
        Dim offset = values.Length * 5 + 1
        For i = 0 To values.Length - 1
            reply.AddRange(New Byte() {i, 0, offset, 0, values(i).Length})
            offset += values(i).Length
        Next
        reply.Add(&HFF)
        For Each value In values
            reply.AddRange(value)
        Next
        Return reply.ToArray()
    End Function

    ' Any login is taken: ENVCHANGE with the collation, LOGINACK for TDS 7.4, DONE.
    Function LoginReply() As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim name = Encoding.Unicode.GetBytes("SqlServerStandIn")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length)) : w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        w.Write(CByte(name.Length \ 2)) : w.Write(name) : w.Write(New Byte() {12, 0, 0, 0})
        WriteDone(w, 0, 0)
        Return ms.ToArray()
    End Function

    ' RPC of sp_executesql: ALL_HEADERS, proc id and options, then nvarchar parameters: the
    ' statement, its declarations, then the values, bound by name.
    Function RpcCommand(message As Byte()) As SqliteCommand
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4 + 6)
        Dim command As New SqliteCommand(Nothing, Db)
        Dim index = 0
        While r.BaseStream.Position < message.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadBytes(9) ' status, type 0xE7, max length, collation
            Dim length = r.ReadUInt16()
            Dim value = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
            If index = 0 Then
                command.CommandText = value
            ElseIf index > 1 Then
                command.Parameters.AddWithValue(name, If(value, DBNull.Value))
            End If
            index += 1
        End While
        Return command
    End Function

    ' COLMETADATA with every column nvarchar, a ROW a row, DONE with the count; or ERROR and DONE.
    Function Execute(command As SqliteCommand) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        SyncLock Db
            Try
                Using reader = command.ExecuteReader()
                    Dim rows = 0
                    If reader.FieldCount > 0 Then
                        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
                        For i = 0 To reader.FieldCount - 1
                            w.Write(0) : w.Write(CUShort(1)) : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                            w.Write(CByte(reader.GetName(i).Length)) : w.Write(Encoding.Unicode.GetBytes(reader.GetName(i)))
                        Next
                        While reader.Read()
                            w.Write(CByte(&HD1))
                            For i = 0 To reader.FieldCount - 1
                                WriteText(w, reader.GetValue(i))
                            Next
                            rows += 1
                        End While
                    End If
                    ' A statement that returns no columns reports a count of 0, unlike SQL Server,
                    ' which reports the rows affected.
                    WriteDone(w, &H10, rows)
                End Using
            Catch ex As Exception
                ms.SetLength(0)
                Dim text = Encoding.Unicode.GetBytes(ex.Message)
                ' Every error goes out as number 50000, state 1, severity 16, unlike SQL Server,
                ' which sends the error's own number and severity.
                w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CUShort(text.Length \ 2)) : w.Write(text) : w.Write(CUShort(0)) : w.Write(0)
                WriteDone(w, 2, 0)
            End Try
        End SyncLock
        Return ms.ToArray()
    End Function

    ' Numbers in invariant form, dates as yyyy-MM-dd HH:mm:ss, NULL as 0xFFFF.
    Sub WriteText(w As BinaryWriter, value As Object)
        If value Is DBNull.Value Then
            w.Write(CUShort(&HFFFF))
            Return
        End If
        Dim text = If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), Convert.ToString(value, CultureInfo.InvariantCulture))
        Dim bytes = Encoding.Unicode.GetBytes(text)
        w.Write(CUShort(bytes.Length)) : w.Write(bytes)
    End Sub

    Sub WriteDone(w As BinaryWriter, status As Integer, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(CUShort(status)) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub
End Module
