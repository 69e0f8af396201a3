Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

' Stand-in for Microsoft SQL Server: TDS 7.4 on 127.0.0.1 as Mono's System.Data.SqlClient speaks
' it (no encryption), running the SQL on SQLite (Mono.Data.Sqlite). Each catalog is an in-memory
' database made from src/Database/CATALOG.sql, then stubs/Data/CATALOG.sql where present; a
' CREATE PROCEDURE there is kept and its body run on an RPC to it, with the RPC's parameters.
Public Class SqlServerStub

    Private Shared ReadOnly Databases As New Dictionary(Of String, DbConnection)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Shared Sub Start(port As Integer)
        For Each catalog In {"EasyBuild", "LRM_JALREBEX_YC"}
            Dim db = DbProviderFactories.GetFactory("Mono.Data.Sqlite").CreateConnection()
            db.ConnectionString = "Data Source=:memory:"
            db.Open()
            For Each file In {Path.Combine("src", "Database", catalog & ".sql"), Path.Combine("stubs", "Data", catalog & ".sql")}
                If Not IO.File.Exists(file) Then Continue For
                ' Batches are split on lines holding only GO, and each batch runs on SQLite. Only
                ' INT IDENTITY(1,1) is rewritten, so every other statement in these files must be
                ' SQL that SQLite accepts, where SQL Server would run T-SQL.
                For Each batch In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim proc = Regex.Match(batch, "^\s*CREATE\s+PROCEDURE\s+(\w+)[\s\S]*?\bAS\b([\s\S]*)$", RegexOptions.IgnoreCase)
                    If proc.Success Then
                        Procedures(proc.Groups(1).Value) = proc.Groups(2).Value
                    ElseIf batch.Trim.Length > 0 Then
                        ' In SQLite, INTEGER auto-numbers only when the column is the INTEGER
                        ' PRIMARY KEY. An identity with a seed or step other than 1,1 is left as
                        ' written.
                        Execute(db, Regex.Replace(batch, "INT\s+IDENTITY\(1,\s*1\)", "INTEGER", RegexOptions.IgnoreCase), Nothing, New MemoryStream, False)
                    End If
                Next
            Next
            Databases(catalog) = db
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Dim worker As New Threading.Thread(Sub() Serve(client))
                    worker.IsBackground = True
                    worker.Start()
                Loop
            End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    Private Shared Sub Serve(client As TcpClient)
        Dim db As DbConnection = Nothing
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim data = ReadMessage(stream, type)
                    If data Is Nothing Then Exit Do
                    Dim reply As New MemoryStream
                    Select Case type
                        Case &H12 ' PRELOGIN: version, then "encryption not supported"
                            ' Encryption is always declined here, so a client whose connection
                            ' string requires encryption cannot connect.
                            reply.Write({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2}, 0, 18)
                        Case &H10 ' LOGIN7: its Initial Catalog picks the database
                            ' Only the Initial Catalog is read from LOGIN7. The user name and
                            ' password are never checked, where SQL Server would refuse a bad
                            ' login.
                            Dim catalog = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), 2 * BitConverter.ToUInt16(data, 70))
                            If Not Databases.TryGetValue(catalog, db) Then
                                WriteError(reply, 4060, "Cannot open database """ & catalog & """ requested by the login.")
                                WriteDone(reply, &HFD, 2, 0, 0)
                            Else
                                Dim env As New MemoryStream
                                env.WriteByte(1)
                                WriteBVarChar(env, catalog)
                                WriteBVarChar(env, "")
                                WriteToken(reply, &HE3, env.ToArray())
                                WriteToken(reply, &HE3, {7, 5, 9, 4, &HD0, 0, &H34, 0})
                                Dim ack As New MemoryStream
                                ack.Write({1, &H74, 0, 0, 4}, 0, 5)
                                WriteBVarChar(ack, "Stand-in SQL Server")
                                ack.Write({12, 0, 0, 0}, 0, 4)
                                WriteToken(reply, &HAD, ack.ToArray())
                                WriteDone(reply, &HFD, 0, 0, 0)
                            End If
                        Case &H1 ' SQL batch
                            Dim skip = BitConverter.ToInt32(data, 0)
                            Execute(db, Encoding.Unicode.GetString(data, skip, data.Length - skip), Nothing, reply, False)
                        Case &H3 ' RPC
                            RunRpc(db, data, reply)
                    End Select
                    WriteMessage(stream, reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' sp_executesql (procedure id 10) runs its first parameter with the named ones; a stored
    ''' procedure runs its kept body with all of them.
    ''' </summary>
    Private Shared Sub RunRpc(db As DbConnection, data As Byte(), reply As MemoryStream)
        Dim r As New BinaryReader(New MemoryStream(data), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength = r.ReadUInt16()
        Dim procName As String = Nothing
        If nameLength = &HFFFF Then
            r.ReadUInt16()
        Else
            procName = New String(r.ReadChars(nameLength))
        End If
        r.ReadUInt16()
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < data.Length
            Dim name = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            parameters.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Dim sql As String = Nothing
        If procName Is Nothing Then
            sql = CStr(parameters(0).Value)
            parameters = parameters.Where(Function(p) p.Key.Length > 0).ToList()
        ElseIf Not Procedures.TryGetValue(procName, sql) Then
            WriteError(reply, 2812, "Could not find stored procedure '" & procName & "'.")
            WriteDone(reply, &HFE, 2, 0, 0)
            Return
        End If
        Execute(db, sql, parameters, reply, True)
    End Sub

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6F ' INTN, BITN, DATETIMN
                r.ReadByte()
                Dim size = r.ReadByte()
                If size = 0 Then Return DBNull.Value
                Dim bytes = r.ReadBytes(size)
                Select Case type
                    Case &H68 : Return bytes(0) <> 0
                    Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) * 10 / 3)
                    Case Else : Return If(size = 8, BitConverter.ToInt64(bytes, 0), BitConverter.ToInt32(bytes, 0))
                End Select
            Case &HE7, &HA7 ' NVARCHAR, VARCHAR
                r.ReadBytes(7)
                Dim size = r.ReadUInt16()
                If size = &HFFFF Then Return DBNull.Value
                Return If(type = &HE7, Encoding.Unicode, Latin1).GetString(r.ReadBytes(size))
            Case Else
                ' Only these five parameter types are read. SQL Server accepts many more, such as
                ' decimal and uniqueidentifier.
                Throw New NotSupportedException("TDS type " & type)
        End Select
    End Function

    ''' <summary>
    ''' Runs one statement on the catalog's database and writes its rows, count or error.
    ''' </summary>
    Private Shared Sub Execute(db As DbConnection, sql As String, parameters As List(Of KeyValuePair(Of String, Object)), reply As MemoryStream, isRpc As Boolean)
        Dim count As Long = 0
        Dim isSelect = False
        Try
            SyncLock db
                Using cmd = db.CreateCommand()
                    cmd.CommandText = sql
                    If parameters IsNot Nothing Then
                        For Each p In parameters
                            Dim parameter = cmd.CreateParameter()
                            parameter.ParameterName = p.Key
                            ' Dates are bound as text in this format, so SQLite compares them as
                            ' strings, where SQL Server would bind a datetime.
                            parameter.Value = If(TypeOf p.Value Is Date, CDate(p.Value).ToString("yyyy-MM-dd HH:mm:ss.fff"), p.Value)
                            cmd.Parameters.Add(parameter)
                        Next
                    End If
                    Using reader = cmd.ExecuteReader()
                        If reader.FieldCount > 0 Then
                            isSelect = True
                            count = WriteRows(reader, reply)
                        End If
                        reader.Close()
                        If Not isSelect Then count = Math.Max(reader.RecordsAffected, 0)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception When Not TypeOf ex Is IOException
            ' Every failure is reported as error 50000 with SQLite's message text, where SQL
            ' Server gives each error its own number and message.
            WriteError(reply, 50000, ex.Message)
            WriteDone(reply, If(isRpc, &HFE, &HFD), 2, 0, 0)
            Return
        End Try
        If isRpc Then
            WriteDone(reply, &HFF, &H11, If(isSelect, &HC1, 0), count)
            ' The return status is always 0, whatever the body does, where SQL Server sends the
            ' value of the procedure's RETURN.
            WriteToken(reply, &H79, BitConverter.GetBytes(0), False)
            WriteDone(reply, &HFE, 0, 0, 0)
        Else
            WriteDone(reply, &HFD, &H10, If(isSelect, &HC1, 0), count)
        End If
    End Sub

    Private Shared Function WriteRows(reader As DbDataReader, reply As MemoryStream) As Long
        Dim w As New BinaryWriter(reply, Encoding.Unicode)
        Dim kinds(reader.FieldCount - 1) As Type
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            kinds(i) = reader.GetFieldType(i)
            w.Write(0)
            w.Write(CUShort(1))
            Select Case Type.GetTypeCode(kinds(i))
                Case TypeCode.Boolean : w.Write({CByte(&H68), CByte(1)})
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : w.Write({CByte(&H26), CByte(4)})
                Case TypeCode.Int64 : w.Write({CByte(&H26), CByte(8)})
                Case TypeCode.DateTime : w.Write({CByte(&H6F), CByte(8)})
                ' Every other column type, including SQLite REAL and TEXT, is described as
                ' nvarchar and sent as text. A non-integer number therefore reaches the client as
                ' a string, where SQL Server would send a float or decimal.
                Case Else
                    kinds(i) = GetType(String)
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            WriteBVarChar(reply, reader.GetName(i))
        Next
        Dim count As Long = 0
        While reader.Read()
            count += 1
            w.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                Dim value = reader.GetValue(i)
                Dim isNull = value Is DBNull.Value
                Select Case Type.GetTypeCode(kinds(i))
                    Case TypeCode.Boolean : w.Write(If(isNull, {CByte(0)}, {CByte(1), CByte(If(CBool(value), 1, 0))}))
                    Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32
                        w.Write(CByte(If(isNull, 0, 4)))
                        If Not isNull Then w.Write(CInt(value))
                    Case TypeCode.Int64
                        w.Write(CByte(If(isNull, 0, 8)))
                        If Not isNull Then w.Write(CLng(value))
                    Case TypeCode.DateTime
                        w.Write(CByte(If(isNull, 0, 8)))
                        If Not isNull Then
                            Dim since = CDate(value) - New Date(1900, 1, 1)
                            w.Write(since.Days)
                            w.Write(CUInt(Math.Round((since - TimeSpan.FromDays(since.Days)).TotalMilliseconds * 3 / 10)))
                        End If
                    Case Else
                        If isNull Then
                            w.Write(UShort.MaxValue)
                        Else
                            Dim text = Encoding.Unicode.GetBytes(Convert.ToString(value))
                            w.Write(CUShort(text.Length))
                            w.Write(text)
                        End If
                End Select
            Next
        End While
        w.Flush()
        Return count
    End Function

    Private Shared Sub WriteError(reply As MemoryStream, number As Integer, message As String)
        Dim body As New MemoryStream
        body.Write(BitConverter.GetBytes(number), 0, 4)
        body.Write({1, 16}, 0, 2)
        Dim text = Encoding.Unicode.GetBytes(message)
        body.Write(BitConverter.GetBytes(CUShort(message.Length)), 0, 2)
        body.Write(text, 0, text.Length)
        WriteBVarChar(body, "stand-in")
        WriteBVarChar(body, "")
        body.Write(BitConverter.GetBytes(1), 0, 4)
        WriteToken(reply, &HAA, body.ToArray())
    End Sub

    Private Shared Sub WriteDone(reply As MemoryStream, token As Byte, status As UShort, command As UShort, count As Long)
        reply.WriteByte(token)
        reply.Write(BitConverter.GetBytes(status), 0, 2)
        reply.Write(BitConverter.GetBytes(command), 0, 2)
        reply.Write(BitConverter.GetBytes(count), 0, 8)
    End Sub

    Private Shared Sub WriteToken(reply As MemoryStream, token As Byte, body As Byte(), Optional withLength As Boolean = True)
        reply.WriteByte(token)
        If withLength Then reply.Write(BitConverter.GetBytes(CUShort(body.Length)), 0, 2)
        reply.Write(body, 0, body.Length)
    End Sub

    Private Shared Sub WriteBVarChar(target As MemoryStream, text As String)
        target.WriteByte(CByte(text.Length))
        Dim bytes = Encoding.Unicode.GetBytes(text)
        target.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end of message; Nothing when the client has gone.
    ''' </summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Function ReadExactly(stream As Stream, buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim n = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    Private Shared Sub WriteMessage(stream As Stream, data As Byte())
        Dim offset = 0
        Dim packet As Byte = 1
        Do
            ' Each packet carries at most 4088 bytes of data plus the 8-byte header, 4096 bytes in
            ' all, whatever packet size the client asked for at login.
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, packet, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packet = CByte((packet + 1) Mod 256)
        Loop Until offset = data.Length
    End Sub

End Class
