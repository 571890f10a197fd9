Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

' Stand-in for SQL Server, for running the site here: a TDS 7.4 listener on 127.0.0.1 that runs what
' the site's SqlClient sends on a SQLite database file. It carries only what the site sends: SQL
' batches, sp_executesql with int, bit, datetime, nvarchar and NULL parameters, result sets, row
' counts, errors, and the begin, commit and rollback of SqlTransaction.
' Usage: SqlServer <port> <database file> <schema file>; a new database file gets the schema.
Module Program
    Public DatabaseFile As String

    Sub Main(args As String())
        DatabaseFile = args(1)
        If Not File.Exists(DatabaseFile) Then
            Using conn As SqliteConnection = Session.OpenDatabase()
                Session.NewCommand(conn, File.ReadAllText(args(2))).ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Call New Session(client).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module

' One client connection
Public Class Session
    ' Packet types
    Private Const SQL_BATCH As Byte = 1, RPC As Byte = 3, REPLY As Byte = 4, ATTENTION As Byte = 6
    Private Const TRANSACTION_MANAGER As Byte = 14, LOGIN7 As Byte = 16, PRELOGIN As Byte = 18
    ' Tokens
    Private Const COLMETADATA As Byte = &H81, ROW_TOKEN As Byte = &HD1, ERROR_TOKEN As Byte = &HAA, LOGINACK As Byte = &HAD
    Private Const ENVCHANGE As Byte = &HE3, RETURNSTATUS As Byte = &H79, DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As Short = 1, DONE_ERROR As Short = 2, DONE_COUNT As Short = &H10, DONE_ATTN As Short = &H20
    Private Const SELECT_COMMAND As Short = &HC1 ' a DONE's command: the count is of rows read, not affected
    Private Const PACKET_SIZE As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' Latin1_General_CI_AS
    Private Shared ReadOnly Utf16 As Encoding = Encoding.Unicode

    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Stream As NetworkStream
    Private m_Db As SqliteConnection
    Private m_Transaction As SqliteTransaction
    Private m_TransactionId As Long
    Private m_Out As New BinaryWriter(New MemoryStream())

    Public Sub New(client As TcpClient)
        m_Client = client
        m_Stream = client.GetStream()
    End Sub

    Public Shared Function OpenDatabase() As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & Program.DatabaseFile & ";Default Timeout=30")
        conn.Open()
        Return conn
    End Function

    ' A command in SQLite's dialect: no [dbo]. prefix, identity columns as AUTOINCREMENT keys
    Public Shared Function NewCommand(conn As SqliteConnection, sql As String) As SqliteCommand
        sql = Regex.Replace(sql, "\[dbo\]\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bINT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        Dim cmd As SqliteCommand = conn.CreateCommand()
        cmd.CommandText = sql
        Return cmd
    End Function

    Public Sub Run()
        Try
            m_Db = OpenDatabase()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case PRELOGIN : SendPreLogin()
                    ' The LOGIN7 message is not read: any user name and password are accepted, and
                    ' the session always reports database master. SQL Server checks the login and
                    ' switches to the database the login names.
                    Case LOGIN7 : SendLoginAck()
                    Case SQL_BATCH : RunBatch(message)
                    Case RPC : RunRpc(message)
                    Case TRANSACTION_MANAGER : RunTransactionRequest(message)
                    ' An attention only gets a DONE with the attention flag. Each earlier request
                    ' has already run to its end by the time this is read, so nothing is
                    ' cancelled, whereas SQL Server stops the running request.
                    Case ATTENTION : WriteDone(DONE, DONE_ATTN, 0)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Finally
            m_Db?.Dispose()
            m_Client.Close()
        End Try
    End Sub

    ' Packets up to the end-of-message one, without their 8-byte headers
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim read As Integer = 0
        While read < buffer.Length
            Dim n As Integer = m_Stream.Read(buffer, read, buffer.Length - read)
            If n = 0 Then Return False
            read += n
        End While
        Return True
    End Function

    ' Sends what was written as one reply, in packets
    Private Sub Send()
        Dim data As Byte() = CType(m_Out.BaseStream, MemoryStream).ToArray()
        m_Out = New BinaryWriter(New MemoryStream())
        Dim offset As Integer = 0, packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(PACKET_SIZE - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = REPLY
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8) : packet(3) = CByte((size + 8) And 255)
            packet(6) = CByte(packetId And 255)
            Array.Copy(data, offset, packet, 8, size)
            m_Stream.Write(packet, 0, packet.Length)
            offset += size : packetId += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Sub SendPreLogin()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, each as token, offset, length
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            m_Out.Write(CByte(i)) : WriteBigEndian16(offset) : WriteBigEndian16(options(i).Length)
            offset += options(i).Length
        Next
        m_Out.Write(CByte(&HFF))
        For Each value As Byte() In options
            m_Out.Write(value)
        Next
    End Sub

    Private Sub SendLoginAck()
        WriteEnvChange(1, BVarChar("master"), BVarChar("master"))
        WriteEnvChange(7, BVarByte(Collation), BVarByte({}))
        WriteEnvChange(4, BVarChar(PACKET_SIZE.ToString()), BVarChar(PACKET_SIZE.ToString()))
        Dim name As Byte() = BVarChar("SQL Server stand-in")
        m_Out.Write(LOGINACK)
        m_Out.Write(CShort(1 + 4 + name.Length + 4))
        m_Out.Write(CByte(1))
        m_Out.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
        m_Out.Write(name)
        m_Out.Write(New Byte() {15, 0, 7, 208})
        WriteDone(DONE, 0, 0)
    End Sub

    ' ALL_HEADERS at the start of a request: its length includes itself
    Private Shared Function SkipHeaders(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Sub RunBatch(message As Byte())
        Dim start As Integer = SkipHeaders(message)
        Execute(Utf16.GetString(message, start, message.Length - start), New Dictionary(Of String, Object), DONE)
    End Sub

    ' sp_executesql: the statement, the parameters' declaration, then the parameters
    Private Sub RunRpc(message As Byte())
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = SkipHeaders(message)
        Dim nameLength As Integer = r.ReadUInt16()
        ' The procedure name or ID is skipped, so every RPC runs as sp_executesql. The first
        ' parameter is taken as the statement and the second, the declaration, is dropped; SQL
        ' Server runs whichever procedure the request names.
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16() ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < message.Length
            Dim name As String = Utf16.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status flags
            values.Add(New KeyValuePair(Of String, Object)(name, ReadParameterValue(r)))
        End While
        Dim parameters As New Dictionary(Of String, Object)
        For i As Integer = 2 To values.Count - 1
            parameters(values(i).Key) = values(i).Value
        Next
        If Execute(CStr(values(0).Value), parameters, DONEINPROC) Then
            m_Out.Write(RETURNSTATUS) : m_Out.Write(0)
            WriteDone(DONEPROC, 0, 0)
        Else
            WriteDone(DONEPROC, DONE_ERROR, 0)
        End If
    End Sub

    ' TYPE_INFO and value of an RPC parameter
    Private Shared Function ReadParameterValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6F, &H6D ' INTN, BITN, DATETIMN, FLTN
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return CInt(data(0))
                            Case 2 : Return CInt(BitConverter.ToInt16(data, 0))
                            Case 4 : Return BitConverter.ToInt32(data, 0)
                        End Select
                        Return BitConverter.ToInt64(data, 0)
                    Case &H68 : Return data(0) <> 0
                    Case &H6F
                        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) * 10 / 3.0))
                End Select
                Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
            Case &HE7, &HA7, &HEF, &HAF ' NVARCHAR, VARCHAR, NCHAR, CHAR
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5) ' collation
                Dim enc As Encoding = If(type = &HE7 OrElse type = &HEF, Utf16, Encoding.Latin1)
                If maxLength = &HFFFF Then Return ReadPlp(r, enc)
                Dim length As Integer = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return enc.GetString(r.ReadBytes(length))
        End Select
        ' Parameter types not listed above, such as decimal or varbinary, are refused here, while
        ' SQL Server accepts them.
        Throw New NotSupportedException("parameter type 0x" & type.ToString("X2"))
    End Function

    ' Partially length-prefixed value: total length, then chunks up to a zero-length one
    Private Shared Function ReadPlp(r As BinaryReader, enc As Encoding) As Object
        If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Exit Do
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return enc.GetString(data.ToArray())
    End Function

    Private Sub RunTransactionRequest(message As Byte())
        Dim request As Integer = BitConverter.ToUInt16(message, SkipHeaders(message))
        Dim id As Byte() = BitConverter.GetBytes(m_TransactionId)
        Select Case request
            Case 5 ' begin
                ' The isolation level and transaction name in the begin request are not read,
                ' unlike SQL Server, which applies them.
                m_Transaction = m_Db.BeginTransaction()
                m_TransactionId += 1
                WriteEnvChange(8, BVarByte(BitConverter.GetBytes(m_TransactionId)), BVarByte({}))
            Case 7, 8 ' commit, rollback
                If request = 7 Then m_Transaction.Commit() Else m_Transaction.Rollback()
                m_Transaction.Dispose()
                m_Transaction = Nothing
                WriteEnvChange(CByte(request + 2), BVarByte({}), BVarByte(id))
        End Select
        WriteDone(DONE, 0, 0)
    End Sub

    ' Runs the statements and writes their result sets and counts; an error is written as an ERROR token
    Private Function Execute(sql As String, parameters As Dictionary(Of String, Object), doneToken As Byte) As Boolean
        Try
            Using cmd As SqliteCommand = NewCommand(m_Db, sql)
                cmd.Transaction = m_Transaction
                For Each p As KeyValuePair(Of String, Object) In parameters
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    ' Row counts of the result sets, else the rows affected
                    Dim results As New List(Of Long)
                    Do
                        If reader.FieldCount > 0 Then results.Add(WriteResultSet(reader))
                    Loop While reader.NextResult()
                    Dim command As Short = If(results.Count > 0, SELECT_COMMAND, 0S)
                    If results.Count = 0 Then results.Add(reader.RecordsAffected)
                    For i As Integer = 0 To results.Count - 1
                        WriteDone(doneToken, If(i < results.Count - 1, DONE_MORE, 0S) Or DONE_COUNT, results(i), command)
                    Next
                End Using
            End Using
            Return True
        Catch ex As SqliteException
            Dim text As Byte() = Utf16.GetBytes(ex.Message)
            Dim server As Byte() = BVarChar("stand-in"), proc As Byte() = BVarChar("")
            m_Out.Write(ERROR_TOKEN)
            m_Out.Write(CShort(4 + 1 + 1 + 2 + text.Length + server.Length + proc.Length + 4))
            ' Every error goes out as number 50000, state 1, severity 16, with SQLite's message
            ' text. SQL Server sends the number of the actual error, such as 2627 for a duplicate
            ' key.
            m_Out.Write(50000) : m_Out.Write(CByte(1)) : m_Out.Write(CByte(16))
            m_Out.Write(CShort(text.Length \ 2)) : m_Out.Write(text)
            m_Out.Write(server) : m_Out.Write(proc) : m_Out.Write(0)
            If doneToken = DONE Then WriteDone(DONE, DONE_ERROR, 0)
            Return False
        End Try
    End Function

    ' Column kinds of a result set, from the declared type or else the values
    Private Enum Kind
        Int
        BigInt
        Bit
        DateTime
        Float
        Str
    End Enum

    ' Writes COLMETADATA and the rows; returns the row count
    Private Function WriteResultSet(reader As SqliteDataReader) As Long
        Dim count As Integer = reader.FieldCount
        Dim declared(count - 1) As String
        For i As Integer = 0 To count - 1
            declared(i) = reader.GetDataTypeName(i).ToUpperInvariant()
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(count - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim kinds(count - 1) As Kind
        m_Out.Write(COLMETADATA)
        m_Out.Write(CShort(count))
        For i As Integer = 0 To count - 1
            kinds(i) = ColumnKind(declared(i), rows, i)
            If kinds(i) = Kind.Int AndAlso rows.Exists(Function(row) Not IsDBNull(row(i)) AndAlso Math.Abs(Convert.ToInt64(row(i))) > Integer.MaxValue) Then kinds(i) = Kind.BigInt
            m_Out.Write(0) ' user type
            m_Out.Write(CShort(1)) ' nullable
            Select Case kinds(i)
                Case Kind.Int : m_Out.Write(New Byte() {&H26, 4})
                Case Kind.BigInt : m_Out.Write(New Byte() {&H26, 8})
                Case Kind.Bit : m_Out.Write(New Byte() {&H68, 1})
                Case Kind.DateTime : m_Out.Write(New Byte() {&H6F, 8})
                Case Kind.Float : m_Out.Write(New Byte() {&H6D, 8})
                ' Text columns are always described as nvarchar(max), and integer columns as int
                ' or bigint according to their values. SQL Server reports each column's declared
                ' type and length.
                Case Kind.Str : m_Out.Write(CByte(&HE7)) : m_Out.Write(CUShort(&HFFFF)) : m_Out.Write(Collation)
            End Select
            m_Out.Write(BVarChar(reader.GetName(i)))
        Next
        For Each row As Object() In rows
            m_Out.Write(ROW_TOKEN)
            For i As Integer = 0 To count - 1
                WriteValue(kinds(i), row(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Function ColumnKind(declared As String, rows As List(Of Object()), column As Integer) As Kind
        If declared.Contains("BIT") Then Return Kind.Bit
        If declared.Contains("DATE") Then Return Kind.DateTime
        If declared.Contains("INT") Then Return Kind.Int
        If declared.Contains("CHAR") OrElse declared.Contains("TEXT") Then Return Kind.Str
        For Each row As Object() In rows
            If TypeOf row(column) Is Long Then Return Kind.Int
            If TypeOf row(column) Is Double Then Return Kind.Float
            If Not IsDBNull(row(column)) Then Exit For
        Next
        Return Kind.Str
    End Function

    Private Sub WriteValue(kind As Kind, value As Object)
        If IsDBNull(value) Then
            If kind = Kind.Str Then m_Out.Write(ULong.MaxValue) Else m_Out.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case Kind.Int : m_Out.Write(CByte(4)) : m_Out.Write(Convert.ToInt32(value))
            Case Kind.BigInt : m_Out.Write(CByte(8)) : m_Out.Write(Convert.ToInt64(value))
            Case Kind.Bit : m_Out.Write(CByte(1)) : m_Out.Write(CByte(If(Convert.ToInt64(value) <> 0, 1, 0)))
            Case Kind.Float : m_Out.Write(CByte(8)) : m_Out.Write(Convert.ToDouble(value))
            Case Kind.DateTime
                ' Any column whose declared type contains DATE is sent as datetime, including
                ' date-only columns, which SQL Server would send as date.
                Dim d As DateTime = DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                Dim days As Integer = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                m_Out.Write(CByte(8)) : m_Out.Write(days) : m_Out.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 3 / 10)))
            Case Kind.Str
                Dim data As Byte() = Utf16.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                m_Out.Write(CULng(data.Length))
                If data.Length > 0 Then m_Out.Write(data.Length) : m_Out.Write(data)
                m_Out.Write(0)
        End Select
    End Sub

    Private Sub WriteDone(token As Byte, status As Short, count As Long, Optional command As Short = 0)
        m_Out.Write(token)
        m_Out.Write(status)
        m_Out.Write(command)
        m_Out.Write(count)
    End Sub

    Private Sub WriteEnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        m_Out.Write(ENVCHANGE)
        m_Out.Write(CShort(1 + newValue.Length + oldValue.Length))
        m_Out.Write(type)
        m_Out.Write(newValue)
        m_Out.Write(oldValue)
    End Sub

    Private Sub WriteBigEndian16(value As Integer)
        m_Out.Write(CByte(value >> 8)) : m_Out.Write(CByte(value And 255))
    End Sub

    ' Text with a one-byte length in characters
    Private Shared Function BVarChar(text As String) As Byte()
        Dim data As Byte() = Utf16.GetBytes(text)
        Return BVarByte(data, text.Length)
    End Function

    ' Bytes with a one-byte length
    Private Shared Function BVarByte(data As Byte(), Optional length As Integer = -1) As Byte()
        Dim result(data.Length) As Byte
        result(0) = CByte(If(length < 0, data.Length, length))
        Array.Copy(data, 0, result, 1, data.Length)
        Return result
    End Function
End Class
