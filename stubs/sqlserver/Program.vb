' Stand-in for SQL Server, which cannot be had here. It listens on 127.0.0.1, speaks just the TDS
' that System.Data.SqlClient under Mono uses to log in and to run a SQL batch, and runs each batch
' on SQLite (Mono.Data.Sqlite) in the database file named on its command line:
'   mono sqlserver.exe PORT DATABASE-FILE USER PASSWORD
' Only that user and password may log in. A result set comes back with SQLite's integers as bigint,
' reals as float, blobs as varbinary(max) and everything else as nvarchar(max); a SQLite error
' comes back as a SQL Server error carrying SQLite's message.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Main opens one SQLite connection and gives each accepted client a background thread running
''' Serve. Serve reads whole messages, answers prelogin and login, and hands each batch after a
''' successful login to RunBatch, and Send splits every reply into packets. A failed login, or a
''' batch before login, closes the connection.
''' </summary>
Module Program
    Private Const PacketSize As Integer = 4096
    Private Database As SqliteConnection
    Private User As String
    Private Password As String

    Sub Main(args As String())
        If args.Length <> 4 Then
            Console.Error.WriteLine("Usage: mono sqlserver.exe PORT DATABASE-FILE USER PASSWORD")
            Environment.Exit(2)
        End If
        User = args(2)
        Password = args(3)
        Database = New SqliteConnection("Data Source=" & args(1))
        Database.Open()
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim loggedIn As Boolean = False
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 ' PRELOGIN
                            Send(stream, PreloginResponse())
                        Case &H10 ' LOGIN7
                            Dim userName As String = Nothing
                            loggedIn = CheckLogin(message, userName)
                            Send(stream, If(loggedIn, LoginAccepted(), Failure(18456, 14, "Login failed for user '" & userName & "'.")))
                            If Not loggedIn Then Exit Do
                        Case &H1 ' SQL batch
                            If Not loggedIn Then Exit Do
                            Send(stream, RunBatch(message))
                        Case &H6 ' attention
                            Send(stream, Done(&H20, 0, 0))
                        Case Else
                            Send(stream, Failure(40000, 16, "The stand-in does not serve TDS message type " & type & "."))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads one message, which may span several packets; Nothing when the client is gone.
    ''' The status bits beside end-of-message (such as a pooled connection's reset) are accepted.</summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(stream, header, 8) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(stream, body, body.Length) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, buffer As Byte(), count As Integer) As Boolean
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets of at most PacketSize bytes.</summary>
    Private Sub Send(stream As Stream, reply As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, reply.Length - offset)
            Dim last As Boolean = offset + size = reply.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(reply, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreloginResponse() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, then their data.
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    End Function

    Private Function CheckLogin(message As Byte(), ByRef userName As String) As Boolean
        userName = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 40), BitConverter.ToUInt16(message, 42) * 2)
        Dim secret(BitConverter.ToUInt16(message, 46) * 2 - 1) As Byte
        Array.Copy(message, BitConverter.ToUInt16(message, 44), secret, 0, secret.Length)
        For i As Integer = 0 To secret.Length - 1
            Dim b As Integer = secret(i) Xor &HA5
            secret(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Return userName = User AndAlso Encoding.Unicode.GetString(secret) = Password
    End Function

    Private Function LoginAccepted() As Byte()
        Dim reply As New MemoryStream
        Dim w As New BinaryWriter(reply, Encoding.Unicode)
        ' The reply always names master as the database, so the Initial Catalog in the login is
        ' ignored, whereas SQL Server switches to that database or fails the login when it does
        ' not exist.
        EnvChange(w, 1, "master", "master")
        ' Announces 4096 whatever packet size the client asked for, where SQL Server takes the
        ' size the client requested.
        EnvChange(w, 4, PacketSize.ToString(), PacketSize.ToString())
        w.Write(CByte(&HE3)) ' collation SQL_Latin1_General_CP1_CI_AS
        w.Write(CUShort(8))
        w.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})
        Dim name As String = "SQLite stand-in"
        w.Write(CByte(&HAD)) ' LOGINACK, TDS 7.4
        w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarchar(w, name)
        w.Write(New Byte() {15, 0, 7, &HD0})
        w.Write(Done(0, 0, 0))
        Return reply.ToArray()
    End Function

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
        w.Write(type)
        BVarchar(w, newValue)
        BVarchar(w, oldValue)
    End Sub

    Private Sub BVarchar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Function Done(status As UShort, command As UShort, count As Long) As Byte()
        Dim token As New MemoryStream
        Dim w As New BinaryWriter(token)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(command)
        w.Write(count)
        Return token.ToArray()
    End Function

    ''' <summary>An ERROR token and a DONE that marks the error.</summary>
    Private Function Failure(number As Integer, severity As Byte, text As String) As Byte()
        Dim reply As New MemoryStream
        Dim w As New BinaryWriter(reply)
        Dim server As String = "127.0.0.1"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        w.Write(CUShort(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
        BVarchar(w, server)
        BVarchar(w, "")
        w.Write(1)
        w.Write(Done(2, 0, 0))
        Return reply.ToArray()
    End Function

    ''' <summary>Runs a SQL batch on SQLite: each result set as COLMETADATA, ROWs and DONE, then the
    ''' statements' row count.</summary>
    Private Function RunBatch(message As Byte()) As Byte()
        Dim headers As Integer = BitConverter.ToInt32(message, 0) ' ALL_HEADERS
        Dim sql As String = Encoding.Unicode.GetString(message, headers, message.Length - headers)
        Dim reply As New MemoryStream
        Dim w As New BinaryWriter(reply)
        Try
            ' Every client shares this one SQLite connection, one batch at a time, so a
            ' transaction or temporary table opened on one connection is seen by all others,
            ' unlike SQL Server's separate sessions.
            SyncLock Database
                Using command As New SqliteCommand(sql, Database), reader As SqliteDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then WriteResultSet(w, reader)
                    Loop While reader.NextResult()
                    ' The reply ends with one DONE carrying the whole batch's row count, where SQL
                    ' Server sends a DONE for each statement.
                    w.Write(If(reader.RecordsAffected >= 0, Done(&H10, 0, reader.RecordsAffected), Done(0, 0, 0)))
                End Using
            End SyncLock
        Catch ex As Exception
            ' Every SQLite error goes out as number 50000, severity 16, rather than the number SQL
            ' Server would give.
            Return Failure(50000, 16, ex.Message)
        End Try
        Return reply.ToArray()
    End Function

    Private Sub WriteResultSet(w As BinaryWriter, reader As SqliteDataReader)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim kinds(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81)) ' COLMETADATA
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            kinds(i) = KindOf(rows, i)
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            w.Write(kinds(i))
            If kinds(i) = &H26 OrElse kinds(i) = &H6D Then
                w.Write(CByte(8))
            Else
                w.Write(CUShort(&HFFFF)) ' (max)
                If kinds(i) = &HE7 Then w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End If
            BVarchar(w, reader.GetName(i))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1)) ' ROW
            For i As Integer = 0 To row.Length - 1
                WriteValue(w, kinds(i), row(i))
            Next
        Next
        w.Write(Done(&H11, &HC1, rows.Count))
    End Sub

    ''' <summary>bigint (INTN) for integers, float (FLTN) for reals, varbinary(max) for blobs,
    ''' nvarchar(max) for the rest and for columns that mix them.</summary>
    Private Function KindOf(rows As List(Of Object()), column As Integer) As Byte
        Dim kind As Byte = 0
        For Each row As Object() In rows
            Dim value As Object = row(column)
            If value Is DBNull.Value Then Continue For
            Dim k As Byte
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                    k = &H26
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    k = &H6D
                Case Else
                    k = If(TypeOf value Is Byte(), CByte(&HA5), CByte(&HE7))
            End Select
            If kind = 0 OrElse kind = k Then
                kind = k
            ElseIf (kind = &H26 OrElse kind = &H6D) AndAlso (k = &H26 OrElse k = &H6D) Then
                kind = &H6D
            Else
                kind = &HE7
            End If
        Next
        Return If(kind = 0, CByte(&HE7), kind)
    End Function

    Private Sub WriteValue(w As BinaryWriter, kind As Byte, value As Object)
        If kind = &H26 OrElse kind = &H6D Then
            If value Is DBNull.Value Then
                w.Write(CByte(0))
            Else
                w.Write(CByte(8))
                If kind = &H26 Then w.Write(Convert.ToInt64(value)) Else w.Write(Convert.ToDouble(value))
            End If
            Return
        End If
        If value Is DBNull.Value Then
            w.Write(ULong.MaxValue) ' PLP null
            Return
        End If
        Dim data As Byte() = If(kind = &HA5, CType(value, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)))
        w.Write(CULng(data.Length))
        If data.Length > 0 Then
            w.Write(data.Length)
            w.Write(data)
        End If
        w.Write(0) ' last chunk
    End Sub

End Module
