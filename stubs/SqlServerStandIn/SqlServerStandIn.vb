' SQL Server stand-in (not SQL Server): a small TDS front on 127.0.0.1:1433 for OnlineOrderImport on a machine
' without SQL Server. It speaks as much TDS as the program's SqlClient sends (pre-login without encryption,
' LOGIN7, SQL batches, transaction manager requests, MARS sessions over SMP) and hands each statement on to
' PostgreSQL through Npgsql, one PostgreSQL connection per client connection, made with the login's user,
' password and database. Only the T-SQL forms that the program uses and PostgreSQL lacks are rewritten.
' Usage: dotnet SqlServerStandIn.dll [PostgreSQL host, default 127.0.0.1]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Module Program
    Sub Main(args As String())
        Dim pgHost As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433, PostgreSQL at " & pgHost)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, pgHost)
            Dim worker As New Threading.Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module

Public Class TdsSession
    Private Const PacketSize As Integer = 4096
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mPgHost As String
    Private mPg As NpgsqlConnection
    Private mMars As Boolean
    Private mSmpOn As Boolean
    Private mTransaction As Long
    'SMP state for each MARS session: what it has sent, what it has received, the message it is building.
    Private ReadOnly mSendSeq As New Dictionary(Of Integer, UInteger)
    Private ReadOnly mRecvCount As New Dictionary(Of Integer, UInteger)
    Private ReadOnly mMessages As New Dictionary(Of Integer, MemoryStream)

    Public Sub New(client As TcpClient, pgHost As String)
        mClient = client
        mStream = client.GetStream()
        mPgHost = pgHost
    End Sub

    Public Sub Run()
        Try
            Do
                If mSmpOn Then ReadSmp() Else ReadPlain()
            Loop
        Catch ex As EndOfStreamException
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("stand-in: " & ex.ToString())
        Finally
            If mPg IsNot Nothing Then mPg.Dispose()
            mClient.Close()
        End Try
    End Sub

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        mStream.ReadExactly(buffer, 0, count)
        Return buffer
    End Function

    'Before MARS starts: plain TDS packets, answered in plain TDS packets.
    Private Sub ReadPlain()
        Dim message As New MemoryStream
        Dim header As Byte()
        Do
            header = ReadExactly(8)
            Dim length As Integer = header(2) * 256 + header(3)
            message.Write(ReadExactly(length - 8))
        Loop While (header(1) And 1) = 0
        Dim reply As Byte() = Handle(header(0), message.ToArray())
        If reply IsNot Nothing Then mStream.Write(reply)
        If header(0) = &H10 AndAlso mMars AndAlso mPg IsNot Nothing Then mSmpOn = True
    End Sub

    'After login with MARS on: SMP packets, each DATA packet carrying one TDS packet of a session.
    Private Sub ReadSmp()
        Dim header As Byte() = ReadExactly(16)
        Dim flags As Byte = header(1)
        Dim sid As Integer = BitConverter.ToUInt16(header, 2)
        Dim length As Integer = CInt(BitConverter.ToUInt32(header, 4))
        Dim payload As Byte() = ReadExactly(length - 16)
        Select Case flags
            Case 1 'SYN
                mSendSeq(sid) = 0
                mRecvCount(sid) = 0
                mMessages(sid) = New MemoryStream
            Case 4 'FIN
                mSendSeq.Remove(sid)
                mRecvCount.Remove(sid)
                mMessages.Remove(sid)
            Case 8 'DATA
                mRecvCount(sid) += 1UI
                mMessages(sid).Write(payload, 8, payload.Length - 8)
                If (payload(1) And 1) = 0 Then
                    SendSmp(2, sid, Array.Empty(Of Byte)())
                    Exit Sub
                End If
                Dim message As Byte() = mMessages(sid).ToArray()
                mMessages(sid) = New MemoryStream
                Dim reply As Byte() = Handle(payload(0), message)
                Dim offset As Integer = 0
                While reply IsNot Nothing AndAlso offset < reply.Length
                    Dim size As Integer = reply(offset + 2) * 256 + reply(offset + 3)
                    mSendSeq(sid) += 1UI
                    SendSmp(8, sid, reply.AsSpan(offset, size).ToArray())
                    offset += size
                End While
        End Select
    End Sub

    Private Sub SendSmp(flags As Byte, sid As Integer, data As Byte())
        Dim packet As New MemoryStream
        Dim w As New BinaryWriter(packet)
        w.Write(CByte(&H53))
        w.Write(flags)
        w.Write(CUShort(sid))
        w.Write(CUInt(16 + data.Length))
        w.Write(mSendSeq(sid))
        w.Write(mRecvCount(sid) + 4UI)
        w.Write(data)
        mStream.Write(packet.ToArray())
    End Sub

    Private Function Handle(type As Byte, message As Byte()) As Byte()
        Select Case type
            ' Attention is answered at once with a DONE carrying the attention flag (0x20).
            ' Statements run one at a time and to their end before the next message is read, so
            ' nothing is ever cancelled.
            Case &H12
                Return Packets(PreLogin(message))
            Case &H10
                Return Packets(Login(message))
            Case &H1
                Return Packets(Batch(message))
            Case &HE
                Return Packets(TransactionRequest(message))
            Case &H6
                Dim t As New TokenWriter
                t.Done(&H20, 0, 0)
                Return Packets(t.ToArray())
            ' Any other message type, such as the RPC requests that SqlClient sends for
            ' parameterized commands, gets error 2812 rather than being run as SQL Server would
            ' run it.
            Case Else
                Dim t As New TokenWriter
                t.ErrorToken(2812, "The stand-in takes SQL batches only (TDS message type " & type & ").")
                Return Packets(t.ToArray())
        End Select
    End Function

    'Splits a reply into tabular result packets.
    Private Function Packets(data As Byte()) As Byte()
        Dim result As New MemoryStream
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            result.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, 1, 0})
            result.Write(data, offset, size)
            offset += size
        Loop While offset < data.Length
        Return result.ToArray()
    End Function

    Private Function PreLogin(message As Byte()) As Byte()
        Dim i As Integer = 0
        While message(i) <> &HFF
            Dim offset As Integer = message(i + 1) * 256 + message(i + 2)
            If message(i) = 4 Then mMars = message(offset) = 1
            i += 5
        End While
        'VERSION, ENCRYPTION (not supported), INSTOPT, MARS
        Dim options As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF}
        ' The encryption byte is 2 whatever the client asked for, so TLS is never set up. SQL
        ' Server can negotiate encryption; a client that insists on it will not get past pre-login
        ' here.
        Dim data As Byte() = {15, 0, 7, &HD0, 0, 0, 2, 0, CByte(If(mMars, 1, 0))}
        Return options.Concat(data).ToArray()
    End Function

    Private Shared Function LoginField(message As Byte(), at As Integer, Optional password As Boolean = False) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, at)
        Dim bytes As Byte() = message.Skip(offset).Take(BitConverter.ToUInt16(message, at + 2) * 2).ToArray()
        If password Then
            For i As Integer = 0 To bytes.Length - 1
                Dim b As Integer = bytes(i) Xor &HA5
                bytes(i) = CByte(((b And &HF) << 4) Or (b >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    Private Function Login(message As Byte()) As Byte()
        Dim user As String = LoginField(message, 40)
        Dim database As String = LoginField(message, 68)
        Dim t As New TokenWriter
        Try
            Dim builder As New NpgsqlConnectionStringBuilder With {.Host = mPgHost, .Username = user,
                .Password = LoginField(message, 44, True), .Database = database, .Pooling = False}
            mPg = New NpgsqlConnection(builder.ConnectionString)
            mPg.Open()
        Catch ex As Exception
            mPg = Nothing
            t.ErrorToken(18456, "Login failed for user '" & user & "'. " & ex.Message, 14)
            t.Done(2, 0, 0)
            Return t.ToArray()
        End Try
        t.EnvChange(1, database)
        t.EnvChange(4, PacketSize.ToString())
        t.CollationChange()
        t.LoginAck()
        t.Done(0, 0, 0)
        Return t.ToArray()
    End Function

    Private Shared Function SkipAllHeaders(message As Byte()) As Integer
        Return CInt(BitConverter.ToUInt32(message, 0))
    End Function

    Private Function TransactionRequest(message As Byte()) As Byte()
        Dim t As New TokenWriter
        ' Only begin, commit and rollback are handled. The isolation level sent with a begin
        ' request is ignored, so each transaction gets PostgreSQL's default level, unlike SQL
        ' Server, which applies the requested one.
        Dim request As Integer = BitConverter.ToUInt16(message, SkipAllHeaders(message))
        Select Case request
            Case 5 'begin
                Run("BEGIN")
                mTransaction += 1
                t.TransactionChange(8, mTransaction, 0)
            Case 7, 8 'commit, rollback
                Run(If(request = 7, "COMMIT", "ROLLBACK"))
                t.TransactionChange(CByte(request + 2), 0, mTransaction)
            Case Else
                t.ErrorToken(2812, "Transaction manager request " & request & " is not supported by the stand-in.")
        End Select
        t.Done(0, 0, 0)
        Return t.ToArray()
    End Function

    Private Sub Run(sql As String)
        Using cmd As New NpgsqlCommand(sql, mPg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Batch(message As Byte()) As Byte()
        Dim start As Integer = SkipAllHeaders(message)
        Dim sql As String = Encoding.Unicode.GetString(message, start, message.Length - start)
        Dim t As New TokenWriter
        Try
            Using cmd As New NpgsqlCommand(Translate(sql), mPg)
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    Dim rows As Long = 0
                    Do
                        If reader.FieldCount > 0 Then
                            rows = 0
                            t.ColumnMetadata(reader)
                            While reader.Read()
                                t.Row(reader)
                                rows += 1
                            End While
                        Else
                            ' Only the last result's count reaches the single DONE sent after the
                            ' loop, whereas SQL Server sends a DONE for each statement. A batch of
                            ' several updates therefore reports just the final statement's rows.
                            rows = Math.Max(reader.RecordsAffected, 0)
                        End If
                    Loop While reader.NextResult()
                    t.Done(&H10, &HC1, rows)
                End Using
            End Using
        Catch ex As PostgresException
            t = New TokenWriter
            ' Every PostgreSQL error is reported as number 50000, so SqlException.Number never
            ' carries SQL Server's own error numbers here.
            t.ErrorToken(50000, ex.MessageText)
            t.Done(2, 0, 0)
        End Try
        Return t.ToArray()
    End Function

    'The T-SQL forms that the program's statements use and PostgreSQL lacks.
    Public Shared Function Translate(sql As String) As String
        sql = Regex.Replace(sql, "\s+with\s*\(\s*(nolock|tablockx)\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bisnull\s*\(", "coalesce(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bdateadd\s*\(\s*day\s*,\s*([^,]+?)\s*,\s*([^)]+?)\s*\)", "($2 + ($1) * interval '1 day')", RegexOptions.IgnoreCase)
        'UPDATE alias SET alias.col = ... FROM table alias [JOIN ...] [WHERE ...]: PostgreSQL names the target
        'table after UPDATE and takes no join to it in FROM, so the row is matched to its alias by ctid.
        Dim m As Match = Regex.Match(sql, "^\s*update\s+(\w+)\s+set\s+(.+?)\s+from\s+(\w+)\s+\1\b(.*?)(?:\s+where\s+(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            Dim tableAlias As String = m.Groups(1).Value
            Dim setList As String = Regex.Replace(m.Groups(2).Value, "(^|,)\s*" & tableAlias & "\.", "$1 ", RegexOptions.IgnoreCase)
            Dim where As String = tableAlias & ".ctid = zz_target.ctid"
            If m.Groups(5).Success Then where &= " and (" & m.Groups(5).Value & ")"
            sql = "update " & m.Groups(3).Value & " zz_target set " & setList & " from " & m.Groups(3).Value & " " & tableAlias & m.Groups(4).Value & " where " & where
        End If
        Return sql
    End Function
End Class

'Writes TDS 7.4 tokens.
Public Class TokenWriter
    Private ReadOnly mBuffer As New MemoryStream
    Private ReadOnly w As New BinaryWriter(mBuffer)
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private mTypes As New List(Of Char)

    Public Function ToArray() As Byte()
        Return mBuffer.ToArray()
    End Function

    Private Sub BVarChar(value As String)
        w.Write(CByte(value.Length))
        w.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub Done(status As Integer, command As Integer, rows As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(rows)
    End Sub

    Public Sub ErrorToken(number As Integer, text As String, Optional severity As Byte = 16)
        Dim body As New MemoryStream
        Dim b As New BinaryWriter(body)
        b.Write(number)
        b.Write(CByte(1))
        b.Write(severity)
        b.Write(CUShort(text.Length))
        b.Write(Encoding.Unicode.GetBytes(text))
        b.Write(CByte(0))
        b.Write(CByte(0))
        b.Write(1)
        w.Write(CByte(&HAA))
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
    End Sub

    Public Sub EnvChange(type As Byte, value As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + value.Length * 2 + 1))
        w.Write(type)
        BVarChar(value)
        w.Write(CByte(0))
    End Sub

    Public Sub CollationChange()
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + Collation.Length + 1))
        w.Write(CByte(7))
        w.Write(CByte(Collation.Length))
        w.Write(Collation)
        w.Write(CByte(0))
    End Sub

    'Begin (8), commit (9) and rollback (10) carry the transaction descriptor as new or old value.
    Public Sub TransactionChange(type As Byte, newValue As Long, oldValue As Long)
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + If(newValue = 0, 1, 9) + If(oldValue = 0, 1, 9)))
        w.Write(type)
        For Each value As Long In {newValue, oldValue}
            If value = 0 Then
                w.Write(CByte(0))
            Else
                w.Write(CByte(8))
                w.Write(value)
            End If
        Next
    End Sub

    Public Sub LoginAck()
        Const name As String = "SQL Server stand-in"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(name)
        w.Write(New Byte() {15, 0, 7, &HD0})
    End Sub

    'Column types: I integer (INTN), F float (FLTN), B bit (BITN), D date (DATEN), T datetime (DATETIMN), S NVARCHAR.
    Public Sub ColumnMetadata(reader As NpgsqlDataReader)
        mTypes.Clear()
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            w.Write(0)
            ' Every column is declared nullable (flags 1). Decimals are sent as 8-byte floats
            ' rather than SQL Server's decimal type, and any type not matched below becomes
            ' NVARCHAR of 8000 bytes, which Row cuts to 4000 characters.
            w.Write(CUShort(1))
            Dim type As Type = reader.GetFieldType(i)
            If type Is GetType(Short) OrElse type Is GetType(Integer) OrElse type Is GetType(Long) Then
                mTypes.Add("I"c)
                w.Write(CByte(&H26))
                w.Write(CByte(If(type Is GetType(Long), 8, 4)))
            ElseIf type Is GetType(Double) OrElse type Is GetType(Single) OrElse type Is GetType(Decimal) Then
                mTypes.Add("F"c)
                w.Write(New Byte() {&H6D, 8})
            ElseIf type Is GetType(Boolean) Then
                mTypes.Add("B"c)
                w.Write(New Byte() {&H68, 1})
            ElseIf type Is GetType(DateTime) AndAlso reader.GetDataTypeName(i) = "date" Then
                mTypes.Add("D"c)
                w.Write(CByte(&H28))
            ElseIf type Is GetType(DateTime) Then
                mTypes.Add("T"c)
                w.Write(New Byte() {&H6F, 8})
            Else
                mTypes.Add("S"c)
                w.Write(CByte(&HE7))
                w.Write(CUShort(8000))
                w.Write(Collation)
            End If
            BVarChar(reader.GetName(i))
        Next
    End Sub

    Public Sub Row(reader As NpgsqlDataReader)
        w.Write(CByte(&HD1))
        For i As Integer = 0 To mTypes.Count - 1
            Dim isNull As Boolean = reader.IsDBNull(i)
            Select Case mTypes(i)
                Case "I"c
                    If isNull Then
                        w.Write(CByte(0))
                    ElseIf reader.GetFieldType(i) Is GetType(Long) Then
                        w.Write(CByte(8))
                        w.Write(reader.GetInt64(i))
                    Else
                        w.Write(CByte(4))
                        w.Write(Convert.ToInt32(reader.GetValue(i)))
                    End If
                Case "F"c
                    w.Write(CByte(If(isNull, 0, 8)))
                    If Not isNull Then w.Write(Convert.ToDouble(reader.GetValue(i)))
                Case "B"c
                    w.Write(CByte(If(isNull, 0, 1)))
                    If Not isNull Then w.Write(reader.GetBoolean(i))
                Case "D"c
                    w.Write(CByte(If(isNull, 0, 3)))
                    If Not isNull Then
                        Dim days As Integer = reader.GetDateTime(i).Subtract(DateTime.MinValue).Days
                        w.Write(New Byte() {CByte(days And 255), CByte((days >> 8) And 255), CByte(days >> 16)})
                    End If
                Case "T"c
                    w.Write(CByte(If(isNull, 0, 8)))
                    If Not isNull Then
                        Dim value As DateTime = reader.GetDateTime(i)
                        w.Write(CInt(value.Date.Subtract(New DateTime(1900, 1, 1)).TotalDays))
                        w.Write(CUInt(Math.Round(value.TimeOfDay.TotalMilliseconds * 0.3)))
                    End If
                Case Else
                    If isNull Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        Dim text As String = Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                        If text.Length > 4000 Then text = text.Substring(0, 4000)
                        w.Write(CUShort(text.Length * 2))
                        w.Write(Encoding.Unicode.GetBytes(text))
                    End If
            End Select
        Next
    End Sub
End Class
