' Stand-in for SQL Server, which can't be had here: "SqlServer PORT FILE" listens on 127.0.0.1 at
' PORT, speaks just enough TDS for System.Data.SqlClient, and runs each statement on the SQLite
' database FILE through Microsoft.Data.Sqlite, each client connection on its own thread with its
' own SQLite connection. It takes any login: sign-in is not rebuilt.
Module SqlServer
    Private Database As String
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        Database = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Do
            Dim thread As New Thread(AddressOf Serve) With {.IsBackground = True}
            thread.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(client As Object)
        Using stream = CType(client, TcpClient).GetStream(), db As New SqliteConnection("Data Source=" & Database)
            db.Open()
            Do
                Dim type As Byte
                Dim message = Receive(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New BinaryWriter(New MemoryStream, Text.Encoding.Unicode)
                Select Case type
                    Case &H12 ' PRELOGIN: ENCRYPTION not supported, so the connection stays plain TCP
                        reply.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
                    Case &H10 ' LOGIN7: ENVCHANGE of the collation, LOGINACK of TDS 7.4
                        reply.Write(New Byte() {&HE3, 8, 0, 7, 5})
                        reply.Write(Collation)
                        reply.Write(CByte(0))
                        reply.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 16, 0, 0, 0})
                        Done(reply, 0, 0)
                    ' Each RPC is read as sp_executesql whatever procedure it names. SQL Server
                    ' would run the procedure the request names.
                    Case 1, 3 ' SQL batch, RPC
                        Run(db, New BinaryReader(New MemoryStream(message), Text.Encoding.Unicode), type, reply)
                End Select
                Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
            Loop
        End Using
    End Sub

    ' Joins a request's packets; Nothing when the client has gone.
    Private Function Receive(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(payload)
            message.Write(payload)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(stream As Stream, data As Byte())
        Dim offset = 0, size = 0
        Do
            size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0})
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

    Private Sub Run(db As SqliteConnection, request As BinaryReader, type As Byte, reply As BinaryWriter)
        request.ReadBytes(request.ReadInt32() - 4) ' ALL_HEADERS
        Using command = db.CreateCommand()
            If type = 1 Then
                command.CommandText = New String(request.ReadChars(CInt(request.BaseStream.Length)))
            Else
                ' sp_executesql: the statement, the declarations, then the parameters by @name
                request.ReadBytes(6)
                While request.BaseStream.Position < request.BaseStream.Length
                    Dim name = New String(request.ReadChars(request.ReadByte()))
                    request.ReadByte() ' status
                    Dim value = ReadValue(request)
                    If name <> "" Then
                        command.Parameters.AddWithValue(name, value)
                    ElseIf command.CommandText = "" Then
                        command.CommandText = value
                    End If
                End While
            End If
            Try
                Execute(command, reply)
            Catch ex As Exception
                Dim text = ex.Message
                reply.Write(CByte(&HAA))
                reply.Write(CUShort(14 + 2 * text.Length))
                reply.Write(50000)
                reply.Write(New Byte() {1, 16}) ' state, class
                reply.Write(CUShort(text.Length))
                reply.Write(text.ToCharArray())
                reply.Write(New Byte() {0, 0}) ' server, procedure
                reply.Write(1) ' line
                Done(reply, 2, 0)
            End Try
        End Using
    End Sub

    ' Reads one parameter's TYPE_INFO and value, as System.Data.SqlClient sends them.
    Private Function ReadValue(request As BinaryReader) As Object
        Dim type = request.ReadByte()
        If type = &HE7 OrElse type = &HA5 Then ' NVARCHAR, VARBINARY
            Dim max = request.ReadUInt16()
            If type = &HE7 Then request.ReadBytes(5)
            Dim data As New MemoryStream
            If max = &HFFFF Then ' PLP: chunks up to one of length 0
                If request.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim chunk = request.ReadInt32()
                While chunk > 0
                    data.Write(request.ReadBytes(chunk))
                    chunk = request.ReadInt32()
                End While
            Else
                Dim length = request.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                data.Write(request.ReadBytes(length))
            End If
            Return If(type = &HE7, Text.Encoding.Unicode.GetString(data.ToArray()), data.ToArray())
        End If
        Dim scale As Byte = 0
        request.ReadByte() ' max length
        If type = &H6C Then scale = request.ReadBytes(2)(1) ' DECIMALN: precision, scale
        Dim bytes = request.ReadBytes(request.ReadByte())
        If bytes.Length = 0 Then Return DBNull.Value
        Select Case type
            Case &H68 ' BITN
                Return bytes(0) <> 0
            Case &H6D ' FLTN
                Return BitConverter.ToDouble(bytes)
            Case &H6F ' DATETIMN: days since 1900, then 1/300 s
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) * 10 / 3)
            Case &H6C ' sign (1 positive), then the magnitude
                Return New Decimal(BitConverter.ToInt32(bytes, 1), BitConverter.ToInt32(bytes, 5), BitConverter.ToInt32(bytes, 9), bytes(0) = 0, scale)
            Case Else ' INTN
                Return If(bytes.Length = 4, BitConverter.ToInt32(bytes), BitConverter.ToInt64(bytes))
        End Select
    End Function

    ' Answers with the rows (COLMETADATA, ROW...) of a query, then DONE with the count.
    Private Sub Execute(command As SqliteCommand, reply As BinaryWriter)
        Dim rows As New List(Of Object()), names As String(), count As Integer
        Using reader = command.ExecuteReader()
            names = Enumerable.Range(0, reader.FieldCount).Select(AddressOf reader.GetName).ToArray()
            While reader.Read()
                Dim values(names.Length - 1) As Object
                reader.GetValues(values)
                rows.Add(values)
            End While
            count = If(names.Length > 0, rows.Count, reader.RecordsAffected)
        End Using
        If names.Length > 0 Then
            ' A column takes the type of its first value that is not NULL; text when there is none.
            Dim types = names.Select(Function(n, i) rows.Select(Function(row) row(i)).FirstOrDefault(Function(v) v IsNot DBNull.Value, "").GetType()).ToArray()
            reply.Write(CByte(&H81))
            reply.Write(CUShort(names.Length))
            For i = 0 To names.Length - 1
                reply.Write(New Byte() {0, 0, 0, 0, 1, 0}) ' user type 0, flags: nullable
                ' Only 64-bit integers, doubles and blobs keep a type of their own. Any other
                ' value, dates and decimals included, is sent as NVARCHAR text, where SQL Server
                ' sends each column's declared type.
                If types(i) Is GetType(Long) Then
                    reply.Write(New Byte() {&H26, 8})
                ElseIf types(i) Is GetType(Double) Then
                    reply.Write(New Byte() {&H6D, 8})
                ElseIf types(i) Is GetType(Byte()) Then
                    reply.Write(New Byte() {&HA5, &H40, &H1F})
                Else
                    reply.Write(New Byte() {&HE7, &H40, &H1F})
                    reply.Write(Collation)
                End If
                reply.Write(CByte(names(i).Length))
                reply.Write(names(i).ToCharArray())
            Next
            For Each row In rows
                reply.Write(CByte(&HD1))
                For i = 0 To names.Length - 1
                    Dim value = row(i)
                    If value Is DBNull.Value Then
                        reply.Write(If(types(i) Is GetType(Long) OrElse types(i) Is GetType(Double), New Byte() {0}, New Byte() {&HFF, &HFF}))
                    ElseIf types(i) Is GetType(Long) Then
                        reply.Write(CByte(8))
                        reply.Write(CLng(value))
                    ElseIf types(i) Is GetType(Double) Then
                        reply.Write(CByte(8))
                        reply.Write(CDbl(value))
                    ElseIf types(i) Is GetType(Byte()) Then
                        reply.Write(CUShort(value.Length))
                        reply.Write(CType(value, Byte()))
                    Else
                        reply.Write(CUShort(2 * value.ToString().Length))
                        reply.Write(value.ToString().ToCharArray())
                    End If
                Next
            Next
        End If
        Done(reply, If(count >= 0, &H10, 0), Math.Max(count, 0))
    End Sub

    Private Sub Done(reply As BinaryWriter, status As Integer, count As Long)
        reply.Write(CByte(&HFD))
        reply.Write(CUShort(status))
        reply.Write(CUShort(0)) ' current command
        reply.Write(count)
    End Sub
End Module
