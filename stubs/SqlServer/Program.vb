' Stand-in for Microsoft SQL Server, which this machine can't have. It listens on 127.0.0.1:1433 and
' speaks the part of TDS that Mono's SqlClient uses for ZentaNo's two queries: PRELOGIN (no
' encryption), LOGIN7 (any login is accepted) and RPC sp_executesql with NVARCHAR parameters. Each
' query goes to SQLite after the T-SQL forms it uses are rewritten. The data is an in-memory SQLite
' database built at start from SKU.sql beside this program, or from the script named on the command line.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module Program

    ' Latin1_General_CI_AS: LCID 0x0409 with its flags, then sort id 52.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private db As SqliteConnection

    Sub Main(args As String())
        Dim script As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SKU.sql"))
        SqliteFunction.RegisterFunction(GetType(TSqlLike))
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        Using cmd As New SqliteCommand(File.ReadAllText(script), db)
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, data from " & script)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION and ENCRYPTION (2: not supported)
                            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 ' LOGIN7
                            Send(stream, LoginAck())
                        Case &H3 ' RPC
                            Send(stream, RunRpc(message))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end of message, and returns their data.
    ''' </summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            ReadFull(stream, header)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            ReadFull(stream, data)
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub ReadFull(stream As Stream, buffer As Byte())
        Dim got As Integer = 0
        Do While got < buffer.Length
            Dim n As Integer = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Throw New EndOfStreamException()
            got += n
        Loop
    End Sub

    ''' <summary>
    ''' Sends a reply as tabular result packets of at most 4096 bytes, the packet size given at login.
    ''' </summary>
    Private Sub Send(stream As Stream, reply As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, reply.Length - offset)
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(offset + size = reply.Length, 1, 0)
            packet(2) = (size + 8) >> 8
            packet(3) = (size + 8) And &HFF
            packet(6) = 1
            Array.Copy(reply, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
        Loop Until offset = reply.Length
    End Sub

    ''' <summary>
    ''' LOGINACK for TDS 7.4, ENVCHANGE packet size 4096, ENVCHANGE SQL collation, DONE.
    ''' </summary>
    Private Function LoginAck() As Byte()
        Dim reply As New MemoryStream()
        Dim w As New BinaryWriter(reply)
        Dim name As String = "SQL Server stand-in"
        w.Write(CByte(&HAD))
        w.Write(CShort(10 + name.Length * 2))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteName(w, name)
        w.Write(New Byte() {15, 0, 7, &HD0})
        w.Write(CByte(&HE3))
        w.Write(CShort(17))
        w.Write(CByte(4))
        WriteName(w, "4096")
        WriteName(w, "4096")
        w.Write(CByte(&HE3))
        w.Write(CShort(8))
        w.Write(New Byte() {7, 5})
        w.Write(Collation)
        w.Write(CByte(0))
        WriteDone(w, &HFD, 0, 0, 0)
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Runs sp_executesql: the statement, rewritten for SQLite, with the parameters after the
    ''' declaration list. The rows come back as NVARCHAR columns.
    ''' </summary>
    Private Function RunRpc(message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        r.ReadBytes(6) ' 0xFFFF, the procedure id (10, sp_executesql) and the option flags
        Dim parameters As New List(Of KeyValuePair(Of String, String))
        Do While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadBytes(2) ' status flags, type NVARCHAR
            Dim maxLength As UShort = r.ReadUInt16()
            r.ReadBytes(5) ' collation
            parameters.Add(New KeyValuePair(Of String, String)(name, ReadValue(r, maxLength = &HFFFF)))
        Loop

        Dim sql As String = parameters(0).Value.Replace("master.dbo.", "").Replace("dbo.", "")
        sql = Regex.Replace(sql, "CONVERT\(VARCHAR\(MAX\),\s*(\w+),\s*2\)", "hex($1)").Replace("+", "||")

        Dim reply As New MemoryStream()
        Dim w As New BinaryWriter(reply)
        Dim rows As Long = 0
        SyncLock db
            Using cmd As New SqliteCommand(sql, db)
                For Each p In parameters.Skip(2)
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    w.Write(CByte(&H81))
                    w.Write(CShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        w.Write(0) ' user type
                        w.Write(CShort(1)) ' nullable
                        w.Write(CByte(&HE7))
                        w.Write(CShort(8000))
                        w.Write(Collation)
                        WriteName(w, reader.GetName(i))
                    Next
                    Do While reader.Read()
                        w.Write(CByte(&HD1))
                        For i As Integer = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then
                                w.Write(UShort.MaxValue)
                            Else
                                Dim data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i)))
                                w.Write(CShort(data.Length))
                                w.Write(data)
                            End If
                        Next
                        rows += 1
                    Loop
                End Using
            End Using
        End SyncLock
        WriteDone(w, &HFF, &H10, &HC1, rows) ' DONEINPROC: a count, of a SELECT
        w.Write(CByte(&H79)) ' RETURNSTATUS 0
        w.Write(0)
        WriteDone(w, &HFE, 0, &HE0, 0) ' DONEPROC
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' An NVARCHAR value: a 2-byte length, or for NVARCHAR(MAX) an 8-byte total and chunks.
    ''' </summary>
    Private Function ReadValue(r As BinaryReader, chunked As Boolean) As String
        If Not chunked Then
            Dim length As UShort = r.ReadUInt16()
            Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
        End If
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Dim chunk As Integer = r.ReadInt32()
        Do While chunk > 0
            data.Write(r.ReadBytes(chunk), 0, chunk)
            chunk = r.ReadInt32()
        Loop
        Return Encoding.Unicode.GetString(data.ToArray())
    End Function

    Private Sub WriteName(w As BinaryWriter, name As String)
        w.Write(CByte(name.Length))
        w.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As Short, command As Short, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

End Module

''' <summary>
''' SQL Server's LIKE in the place of SQLite's: % and _ as there, and [...] for one character of a
''' set or range ([^...] for none of them), which is how a wildcard is matched as itself.
''' </summary>
<SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TSqlLike
    Inherits SqliteFunction

    Public Overrides Function Invoke(args() As Object) As Object
        Dim pattern As String = Convert.ToString(args(0))
        Dim expression As New StringBuilder("^")
        Dim i As Integer = 0
        Do While i < pattern.Length
            Dim close As Integer = If(pattern(i) = "["c, pattern.IndexOf("]"c, Math.Min(i + 2, pattern.Length)), -1)
            If pattern(i) = "%"c Then
                expression.Append(".*")
            ElseIf pattern(i) = "_"c Then
                expression.Append(".")
            ElseIf close > 0 Then
                expression.Append("[").Append(pattern.Substring(i + 1, close - i - 1).Replace("\", "\\").Replace("[", "\[")).Append("]")
                i = close
            Else
                expression.Append(Regex.Escape(pattern(i)))
            End If
            i += 1
        Loop
        Return If(Regex.IsMatch(Convert.ToString(args(1)), expression.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline), 1, 0)
    End Function

End Class
