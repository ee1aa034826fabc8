' Stand-in for SQL Server, for running and testing DrameVik where no SQL Server exists.
' A small TDS server that speaks just the part of the protocol that the program's SqlClient uses
' (PRELOGIN without encryption, LOGIN7, SQL batches, sp_executesql calls) and hands every
' statement to SQLite: one database file per database name, <folder>/<Database>.db.
' Start: mono SqlServerStandIn.exe <port> <folder>
Module TdsServer

    Private folder As String

    Private Class Column
        Public Name As String
        Public Kind As String
        Public NotNull As Boolean
        Public Key As Boolean
        Public Identity As Boolean
        Public Precision As Byte = 18
        Public Scale As Byte = 0
    End Class

    Sub Main(args As String())
        folder = args(1)
        Directory.CreateDirectory(folder)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0) & ", databases in " & folder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim database As SqliteConnection = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New BinaryWriter(New MemoryStream)
                Try
                    Select Case type
                        Case &H12 : reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2}) ' VERSION, ENCRYPTION = not supported
                        Case &H10 : database = Login(message, reply)
                        Case &H1 : RunBatch(database, message, reply)
                        Case &H3 : RunProcedure(database, message, reply)
                        ' Every other message type, transaction manager requests among them, gets
                        ' just a DONE with the attention bit and nothing else is done, whereas SQL
                        ' Server carries such requests out.
                        Case Else : WriteDone(reply, &HFD, &H20, 0) ' attention
                    End Select
                Catch ex As Exception
                    reply = New BinaryWriter(New MemoryStream)
                    WriteError(reply, ex.Message)
                    WriteDone(reply, &HFD, 2, 0)
                End Try
                Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As IOException
        Finally
            If database IsNot Nothing Then database.Dispose()
            client.Close()
        End Try
    End Sub

    ' One message: the packets up to the one whose status has the end-of-message bit.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count <= 0 Then Return False
            done += count
        End While
        Return True
    End Function

    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size >= payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And 255
            packet(6) = packetId And 255
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    ' The Database field of LOGIN7 picks the file; any user and password are accepted.
    Private Function Login(message As Byte(), reply As BinaryWriter) As SqliteConnection
        Dim name As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        ' An empty Database field opens master.db. A name with no file behind it gets a new empty
        ' file when the connection opens, where SQL Server refuses a login to a database that does
        ' not exist.
        If name = String.Empty Then name = "master"
        Dim database As New SqliteConnection("Data Source=" & Path.Combine(folder, name & ".db") & ";Default Timeout=30")
        database.Open()
        Dim program As Byte() = Encoding.Unicode.GetBytes("SQL Server stand-in")
        reply.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' ENVCHANGE collation
        reply.Write(CByte(&HAD)) ' LOGINACK, TDS 7.4
        reply.Write(CShort(10 + program.Length))
        reply.Write(New Byte() {1, &H74, 0, 0, 4, program.Length \ 2})
        reply.Write(program)
        reply.Write(New Byte() {16, 0, 0, 0})
        WriteDone(reply, &HFD, 0, 0)
        Return database
    End Function

    Private Sub RunBatch(database As SqliteConnection, message As Byte(), reply As BinaryWriter)
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        Dim text As String = Encoding.Unicode.GetString(message, headers, message.Length - headers)
        ' SqlCommandBuilder asks for the schema inside SET FMTONLY ON: metadata and no rows.
        Dim schemaOnly As Boolean = Regex.IsMatch(text, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase)
        If text.Trim = String.Empty Then
            WriteDone(reply, &HFD, 0, 0)
        Else
            Execute(New SqliteCommand(text, database), reply, schemaOnly, &HFD, 0)
        End If
    End Sub

    ' sp_executesql: the statement, its declarations, then the parameters by name.
    Private Sub RunProcedure(database As SqliteConnection, message As Byte(), reply As BinaryWriter)
        Dim reader As New BinaryReader(New MemoryStream(message))
        reader.BaseStream.Position = BitConverter.ToInt32(message, 0)
        Dim nameLength As Integer = reader.ReadUInt16()
        ' The procedure name or number is read and dropped, so every RPC request is run as if it
        ' were sp_executesql, while SQL Server runs the procedure it names.
        If nameLength = &HFFFF Then reader.ReadUInt16() Else reader.ReadBytes(nameLength * 2)
        reader.ReadUInt16()
        Dim command As New SqliteCommand(String.Empty, database)
        Dim index As Integer = 0
        While reader.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
            reader.ReadByte()
            Dim value As Object = ReadValue(reader)
            If index = 0 Then
                command.CommandText = value
            ElseIf index > 1 Then
                command.Parameters.AddWithValue(name, value)
            End If
            index += 1
        End While
        Execute(command, reply, False, &HFF, 1)
        WriteDone(reply, &HFE, 0, 0)
    End Sub

    ' A parameter's TYPE_INFO and value, as the client writes them.
    Private Function ReadValue(reader As BinaryReader) As Object
        Dim type As Byte = reader.ReadByte()
        Dim data As Byte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                reader.ReadByte()
                Dim length As Integer = reader.ReadByte()
                If length = 0 Then Return DBNull.Value
                data = reader.ReadBytes(length)
                If type = &H68 Then Return data(0) <> 0
                If type = &H6D Then Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                If type = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
                Select Case length
                    Case 1 : Return data(0)
                    Case 2 : Return BitConverter.ToInt16(data, 0)
                    Case 4 : Return BitConverter.ToInt32(data, 0)
                    Case Else : Return BitConverter.ToInt64(data, 0)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                reader.ReadBytes(2)
                Dim scale As Byte = reader.ReadByte()
                Dim length As Integer = reader.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = reader.ReadByte() = 1
                Dim magnitude(15) As Byte
                reader.ReadBytes(length - 1).CopyTo(magnitude, 0)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
            Case &HE7, &HA7, &HA5, &HAD ' NVARCHAR, VARCHAR, BIGVARBIN, BIGBINARY
                Dim size As Integer = reader.ReadUInt16()
                If type = &HE7 OrElse type = &HA7 Then reader.ReadBytes(5)
                If size = &HFFFF Then
                    data = ReadPlp(reader)
                Else
                    Dim length As Integer = reader.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, reader.ReadBytes(length))
                End If
            Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE
                reader.ReadInt32()
                If type <> &H22 Then reader.ReadBytes(5)
                Dim length As Integer = reader.ReadInt32()
                data = If(length = -1, Nothing, reader.ReadBytes(length))
            Case Else
                ' Parameter types outside those listed above, such as DATETIME2 or
                ' UNIQUEIDENTIFIER, make the whole call fail with this message, while SQL Server
                ' accepts them.
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported by the stand-in.")
        End Select
        If data Is Nothing Then Return DBNull.Value
        If type = &HE7 OrElse type = &H63 Then Return Encoding.Unicode.GetString(data)
        If type = &HA7 OrElse type = &H23 Then Return Encoding.UTF8.GetString(data)
        Return data
    End Function

    Private Function ReadPlp(reader As BinaryReader) As Byte()
        If reader.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = reader.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(reader.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    ' Runs the statement in SQLite and writes its result set (with the browse metadata that
    ' SqlCommandBuilder needs) or its row count.
    Private Sub Execute(command As SqliteCommand, reply As BinaryWriter, schemaOnly As Boolean, doneToken As Byte, more As Short)
        Dim match As Match = Regex.Match(command.CommandText, "\bFROM\s+\[?(\w+)\]?", RegexOptions.IgnoreCase)
        Dim table As String = match.Groups(1).Value
        Dim info As New DataTable
        If match.Success Then
            Using pragma As New SqliteCommand("PRAGMA table_info(""" & table & """)", command.Connection)
                info.Load(pragma.ExecuteReader())
            End Using
        End If
        ' The statement runs in SQLite even under FMTONLY, and only its rows are left out below,
        ' whereas SQL Server does not execute the statements while FMTONLY is ON.
        Using reader As SqliteDataReader = command.ExecuteReader()
            If reader.FieldCount = 0 Then
                WriteDone(reply, doneToken, &H10 Or more, Math.Max(reader.RecordsAffected, 0))
                Return
            End If
            Dim keys As Integer = If(info.Rows.Count > 0, info.Select("pk > 0").Length, 0)
            Dim columns As New List(Of Column)
            For i As Integer = 0 To reader.FieldCount - 1
                columns.Add(Describe(reader.GetName(i), reader.GetDataTypeName(i), info, keys))
            Next
            WriteMetadata(reply, columns, If(info.Rows.Count > 0, table, String.Empty))
            Dim count As Long = 0
            While Not schemaOnly AndAlso reader.Read()
                reply.Write(CByte(&HD1))
                For i As Integer = 0 To columns.Count - 1
                    WriteValue(reply, columns(i), reader.GetValue(i))
                Next
                count += 1
            End While
            WriteDone(reply, doneToken, &H10 Or more, count)
        End Using
    End Sub

    ' SQLite's declared type gives the TDS type; an INTEGER PRIMARY KEY is the key and an identity.
    Private Function Describe(name As String, declared As String, info As DataTable, keys As Integer) As Column
        Dim column As New Column With {.Name = name}
        For Each row As DataRow In info.Rows
            If String.Equals(row("name").ToString, name, StringComparison.OrdinalIgnoreCase) Then
                declared = row("type").ToString
                column.Key = CInt(row("pk")) > 0
                column.Identity = column.Key AndAlso keys = 1 AndAlso declared.ToUpperInvariant = "INTEGER"
                column.NotNull = CInt(row("notnull")) = 1 OrElse column.Identity
            End If
        Next
        Dim upper As String = If(declared, String.Empty).ToUpperInvariant
        If upper.Contains("BIGINT") Then
            column.Kind = "BIGINT"
        ElseIf upper.Contains("INT") Then
            column.Kind = "INT"
        ElseIf upper.Contains("BIT") Then
            column.Kind = "BIT"
        ElseIf upper.Contains("DEC") OrElse upper.Contains("NUMERIC") Then
            column.Kind = "DECIMAL"
            Dim size As Match = Regex.Match(upper, "\((\d+)\s*(,\s*(\d+))?")
            If size.Success Then
                column.Precision = CByte(size.Groups(1).Value)
                If size.Groups(3).Success Then column.Scale = CByte(size.Groups(3).Value)
            End If
        ElseIf upper.Contains("REAL") Then
            column.Kind = "REAL"
        ElseIf upper.Contains("FLOA") OrElse upper.Contains("DOUB") Then
            column.Kind = "FLOAT"
        ElseIf upper.Contains("DATE") OrElse upper.Contains("TIME") Then
            column.Kind = "DATETIME"
        ElseIf upper.Contains("IMAGE") OrElse upper.Contains("BINARY") OrElse upper.Contains("BLOB") Then
            column.Kind = "BINARY"
        Else
            column.Kind = "NVARCHAR"
        End If
        ' Only the fixed-length types can say NOT NULL: INTN, BITN, FLTN and DATETIMN need the flag.
        If column.Kind = "DECIMAL" OrElse column.Kind = "BINARY" OrElse column.Kind = "NVARCHAR" Then column.NotNull = False
        Return column
    End Function

    Private Sub WriteMetadata(reply As BinaryWriter, columns As List(Of Column), table As String)
        reply.Write(CByte(&H81))
        reply.Write(CShort(columns.Count))
        For Each column As Column In columns
            reply.Write(0)
            reply.Write(CShort(&H8 Or If(column.NotNull, 0, 1) Or If(column.Identity, &H10, 0)))
            Select Case column.Kind
                Case "INT" : reply.Write(If(column.NotNull, New Byte() {&H38}, New Byte() {&H26, 4}))
                Case "BIGINT" : reply.Write(If(column.NotNull, New Byte() {&H7F}, New Byte() {&H26, 8}))
                Case "BIT" : reply.Write(If(column.NotNull, New Byte() {&H32}, New Byte() {&H68, 1}))
                Case "REAL" : reply.Write(If(column.NotNull, New Byte() {&H3B}, New Byte() {&H6D, 4}))
                Case "FLOAT" : reply.Write(If(column.NotNull, New Byte() {&H3E}, New Byte() {&H6D, 8}))
                Case "DATETIME" : reply.Write(If(column.NotNull, New Byte() {&H3D}, New Byte() {&H6F, 8}))
                Case "DECIMAL" : reply.Write(New Byte() {&H6A, 17, column.Precision, column.Scale})
                Case "BINARY" : reply.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else : reply.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End Select
            reply.Write(CByte(column.Name.Length))
            reply.Write(Encoding.Unicode.GetBytes(column.Name))
        Next
        If table = String.Empty Then Return
        ' TABNAME (one table, one part) and COLINFO (status 08 = key column).
        reply.Write(CByte(&HA4))
        reply.Write(CShort(3 + table.Length * 2))
        reply.Write(CByte(1))
        reply.Write(CShort(table.Length))
        reply.Write(Encoding.Unicode.GetBytes(table))
        reply.Write(CByte(&HA5))
        reply.Write(CShort(3 * columns.Count))
        For i As Integer = 0 To columns.Count - 1
            reply.Write(New Byte() {i + 1, 1, If(columns(i).Key, 8, 0)})
        Next
    End Sub

    Private Sub WriteValue(reply As BinaryWriter, column As Column, value As Object)
        Dim data As Byte() = Nothing
        If Not IsDBNull(value) Then
            Select Case column.Kind
                Case "INT" : data = BitConverter.GetBytes(Convert.ToInt32(value))
                Case "BIGINT" : data = BitConverter.GetBytes(Convert.ToInt64(value))
                Case "BIT" : data = New Byte() {If(Convert.ToInt64(value) <> 0, 1, 0)}
                Case "REAL" : data = BitConverter.GetBytes(Convert.ToSingle(value))
                Case "FLOAT" : data = BitConverter.GetBytes(Convert.ToDouble(value))
                Case "DATETIME"
                    Dim moment As DateTime = Convert.ToDateTime(value)
                    data = New Byte(7) {}
                    BitConverter.GetBytes((moment.Date - New DateTime(1900, 1, 1)).Days).CopyTo(data, 0)
                    BitConverter.GetBytes(CInt(Math.Min(moment.TimeOfDay.TotalMilliseconds * 0.3, 25919999))).CopyTo(data, 4)
                Case "DECIMAL"
                    Dim number As Decimal = Decimal.Round(Convert.ToDecimal(value), column.Scale)
                    data = New Byte(16) {}
                    data(0) = If(number < 0, 0, 1)
                    BitConverter.GetBytes(CLng(Math.Abs(number) * CDec(10 ^ column.Scale))).CopyTo(data, 1)
                Case "BINARY" : data = If(TypeOf value Is Byte(), value, Encoding.UTF8.GetBytes(value.ToString))
                Case Else : data = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
            End Select
        End If
        If column.Kind = "BINARY" OrElse column.Kind = "NVARCHAR" Then
            ' PLP: total length (all ones for NULL), one chunk, terminator.
            If data Is Nothing Then
                reply.Write(-1L)
            Else
                reply.Write(CLng(data.Length))
                If data.Length > 0 Then reply.Write(data.Length) : reply.Write(data)
                reply.Write(0)
            End If
        ElseIf column.NotNull Then
            reply.Write(data)
        ElseIf data Is Nothing Then
            reply.Write(CByte(0))
        Else
            reply.Write(CByte(data.Length))
            reply.Write(data)
        End If
    End Sub

    Private Sub WriteDone(reply As BinaryWriter, token As Byte, status As Short, count As Long)
        reply.Write(token)
        reply.Write(status)
        reply.Write(CShort(0))
        reply.Write(count)
    End Sub

    Private Sub WriteError(reply As BinaryWriter, text As String)
        Dim server As Byte() = Encoding.Unicode.GetBytes("standin")
        Dim message As Byte() = Encoding.Unicode.GetBytes(text)
        reply.Write(CByte(&HAA))
        reply.Write(CShort(14 + message.Length + server.Length))
        ' Every error goes out as number 50000, state 1, class 16, carrying the SQLite message,
        ' where SQL Server sends the number and severity of the actual error.
        reply.Write(50000)
        reply.Write(New Byte() {1, 16})
        reply.Write(CShort(text.Length))
        reply.Write(message)
        reply.Write(CByte(server.Length \ 2))
        reply.Write(server)
        reply.Write(CByte(0))
        reply.Write(1)
    End Sub

End Module
