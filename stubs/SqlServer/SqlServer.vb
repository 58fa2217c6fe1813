' Stand-in for SQL Server, which these machines lack: it serves the northwind and xmlnet databases
' on 127.0.0.1:1433, speaking just enough TDS 7.4 for the program's SqlClient to log in, run a
' batch and read its result. Each connection gets an in-memory SQLite database made from the seed
' file named after the database (northwind.sql, xmlnet.sql).
Module SqlServer

    ''' <summary>
    ''' Main gives each client its own thread running Serve, which reads messages with ReadMessage
    ''' and sends each reply built in memory through Send, split into packets.
    ''' </summary>
    Const ForXmlExplicit As String = "\s*FOR\s+XML\s+EXPLICIT\s*$"

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    ' Answers one connection's messages until the client closes it.
    Sub Serve(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim database As SqliteConnection = Nothing
        Dim type As Byte
        Dim data As Byte() = ReadMessage(stream, type)
        While data IsNot Nothing
            Dim reply As New MemoryStream
            Dim writer As New BinaryWriter(reply, Encoding.Unicode)
            Select Case type
                Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION not supported
                    ' Unlike SQL Server, which can negotiate TLS here, this fixed reply always
                    ' leaves the session unencrypted.
                    writer.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                Case &H10 ' LOGIN7
                    Dim name As String = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), 2 * BitConverter.ToUInt16(data, 70))
                    ' The login's user name and password are ignored, so any login succeeds,
                    ' unlike SQL Server, which checks them.
                    database = OpenDatabase(name)
                    writer.Write(CByte(&HE3)) : writer.Write(CUShort(3 + 2 * name.Length)) : writer.Write(CByte(1))
                    WriteName(writer, name) : WriteName(writer, "")
                    writer.Write(CByte(&HAD)) : writer.Write(CUShort(10 + 2 * "SqlServer".Length)) : writer.Write(New Byte() {1, &H74, 0, 0, 4})
                    WriteName(writer, "SqlServer") : writer.Write(New Byte() {1, 0, 0, 0})
                    WriteDone(writer, 0, 0, 0)
                Case &H1 ' SQL batch: ALL_HEADERS, then the text
                    Dim start As Integer = BitConverter.ToInt32(data, 0)
                    RunBatch(writer, database, Encoding.Unicode.GetString(data, start, data.Length - start))
            End Select
            writer.Flush()
            Send(stream, reply.ToArray())
            data = ReadMessage(stream, type)
        End While
        database?.Dispose()
        client.Close()
    End Sub

    ' Reads the packets of one message; Nothing once the client has closed the connection.
    Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
            type = header(0)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        For offset As Integer = 0 To payload.Length - 1 Step 4088
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Integer = If(offset + size = payload.Length, 1, 0)
            stream.Write(New Byte() {4, last, (size + 8) \ 256, (size + 8) Mod 256, 0, 0, 1, 0})
            stream.Write(payload, offset, size)
        Next
    End Sub

    Function OpenDatabase(ByVal name As String) As SqliteConnection
        ' Data lives only in this connection's memory, so writes vanish on close and stay unseen
        ' by other connections, unlike SQL Server.
        Dim database As New SqliteConnection("Data Source=:memory:")
        database.Open()
        Using seed As New SqliteCommand(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, name & ".sql")), database)
            seed.ExecuteNonQuery()
        End Using
        Return database
    End Function

    ' Runs the batch in SQLite with T-SQL's string + read as ||, and writes its result as
    ' nvarchar(max) columns; FOR XML EXPLICIT gives the XML of the rows as one row.
    Sub RunBatch(ByVal writer As BinaryWriter, ByVal database As SqliteConnection, ByVal sql As String)
        ' Every + outside quotes becomes ||, so numbers are joined as text where T-SQL would add
        ' them.
        Dim parts As String() = sql.Split("'"c)
        For i As Integer = 0 To parts.Length - 1 Step 2
            parts(i) = parts(i).Replace("+", "||")
        Next
        Dim count As Long = 0
        Using command As New SqliteCommand(Regex.Replace(String.Join("'", parts), ForXmlExplicit, "", RegexOptions.IgnoreCase), database),
              reader As SqliteDataReader = command.ExecuteReader()
            If Regex.IsMatch(sql, ForXmlExplicit, RegexOptions.IgnoreCase) Then
                WriteColumns(writer, {"XML"})
                WriteRow(writer, {ExplicitXml(reader)})
                count = 1
            Else
                ' Columns are always described as nvarchar(max) and values sent as text, whatever
                ' their SQLite type, where SQL Server sends each column's own type.
                WriteColumns(writer, Enumerable.Range(0, reader.FieldCount).Select(AddressOf reader.GetName))
                While reader.Read()
                    WriteRow(writer, Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(reader.IsDBNull(i), Nothing, reader.GetString(i))))
                    count += 1
                End While
            End If
        End Using
        WriteDone(writer, &H10, &HC1, count)
    End Sub

    ' The universal table as XML: columns Tag, Parent, then Element!Tag!Attribute[!element].
    Function ExplicitXml(ByVal reader As SqliteDataReader) As String
        Dim xml As New StringBuilder
        Using writer As XmlWriter = XmlWriter.Create(xml, New XmlWriterSettings With {.ConformanceLevel = ConformanceLevel.Fragment})
            Dim open As New Stack(Of Integer)
            While reader.Read()
                Dim tag As Integer = reader.GetInt32(0)
                Dim parent As Integer = If(reader.IsDBNull(1), 0, reader.GetInt32(1))
                While open.Count > 0 AndAlso open.Peek() <> parent
                    open.Pop()
                    writer.WriteEndElement()
                End While
                Dim columns = (From i In Enumerable.Range(2, reader.FieldCount - 2)
                               Let name = reader.GetName(i).Split("!"c)
                               Where CInt(name(1)) = tag Select i, name).ToList()
                writer.WriteStartElement(columns(0).name(0))
                For Each column In columns.Where(Function(c) c.name.Length = 3 AndAlso Not reader.IsDBNull(c.i))
                    writer.WriteAttributeString(column.name(2), reader.GetString(column.i))
                Next
                For Each column In columns.Where(Function(c) c.name.Length = 4 AndAlso Not reader.IsDBNull(c.i))
                    writer.WriteElementString(column.name(2), reader.GetString(column.i))
                Next
                open.Push(tag)
            End While
        End Using
        Return xml.ToString()
    End Function

    Sub WriteName(ByVal writer As BinaryWriter, ByVal name As String)
        writer.Write(CByte(name.Length))
        writer.Write(name.ToCharArray())
    End Sub

    Sub WriteDone(ByVal writer As BinaryWriter, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
        writer.Write(CByte(&HFD)) : writer.Write(status) : writer.Write(command) : writer.Write(count)
    End Sub

    Sub WriteColumns(ByVal writer As BinaryWriter, ByVal names As IEnumerable(Of String))
        writer.Write(CByte(&H81)) : writer.Write(CUShort(names.Count()))
        For Each name As String In names
            writer.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            WriteName(writer, name)
        Next
    End Sub

    ' A ROW of PLP values: the byte length, one chunk, the terminator; NULL as an all-ones length.
    Sub WriteRow(ByVal writer As BinaryWriter, ByVal values As IEnumerable(Of String))
        writer.Write(CByte(&HD1))
        For Each value As String In values
            If value Is Nothing Then
                writer.Write(ULong.MaxValue)
                Continue For
            End If
            Dim bytes As Byte() = Encoding.Unicode.GetBytes(value)
            writer.Write(CLng(bytes.Length))
            If bytes.Length > 0 Then writer.Write(bytes.Length) : writer.Write(bytes)
            writer.Write(0)
        Next
    End Sub

End Module
