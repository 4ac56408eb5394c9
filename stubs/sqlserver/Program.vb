' stands in for SQL Server: listens on 127.0.0.1:<port>, speaks TDS 7.x to the program's SqlClient
' and hands each statement to Engine (SQLite storage).
' Usage: mono SqlServerStandIn.exe <port> <sqlite-file> <schema.sql>
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Accepts TCP connections on the loopback address at the given port and serves each one on its own
''' background thread, where a Session reads TDS messages and answers them through a single shared
''' Engine backed by SQLite instead of a real database server.
''' </summary>
Module Program
    Public Db As Engine

    Sub Main(args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: SqlServerStandIn.exe <port> <sqlite-file> <schema.sql>")
            Environment.Exit(2)
        End If
        Db = New Engine(args(1), args(2))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0) & ", data in " & args(1))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module

' One client connection: reads TDS messages and answers them.
Public Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly s As NetworkStream
    Private packetSize As Integer = 4096

    Public Sub New(c As TcpClient)
        client = c
        s = c.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreLoginReply())
                    Case &H10 : Send(LoginReply(msg))
                    Case 1 : Send(Batch(msg))
                    Case 3 : Send(Rpc(msg))
                    Case 6
                        Dim w As New TokenWriter()
                        w.Done(&HFD, &H20, 0, 0)
                        Send(w.ToArray())
                    Case Else
                        Dim w As New TokenWriter()
                        w.ErrorToken("Unsupported TDS message type " & type)
                        w.Done(&HFD, 2, 0, 0)
                        Send(w.ToArray())
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine("connection ended: " & ex.Message)
        End Try
        client.Close()
    End Sub

    ' A whole message: packets up to the one marked end-of-message.
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream()
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim body = ReadExact(h(2) * 256 + h(3) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = s.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ' Sends a reply (type 4, tabular result) split into packets of the agreed size.
    Private Sub Send(data As Byte())
        Dim pos = 0, id = 1
        Dim chunk = packetSize - 8
        Do
            Dim n = Math.Min(chunk, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(last, CByte(1), CByte(0))
            p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255)
            ' Every packet carries the fixed session id 51, whereas SQL Server puts that
            ' connection's own session id here.
            p(4) = 0 : p(5) = 51 : p(6) = CByte(id And 255) : p(7) = 0
            Buffer.BlockCopy(data, pos, p, 8, n)
            s.Write(p, 0, p.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ' PRELOGIN answer: version 15.0.2000, encryption not supported, no instance, no MARS.
    Private Function PreLoginReply() As Byte()
        Dim opts = {New Byte() {0, 15, 0, 7, 208, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
        Dim ms As New MemoryStream()
        Dim offset = opts.Length * 5 + 1
        For Each o In opts
            ms.WriteByte(o(0))
            ms.WriteByte(CByte(offset >> 8)) : ms.WriteByte(CByte(offset And 255))
            ms.WriteByte(0) : ms.WriteByte(CByte(o.Length - 1))
            offset += o.Length - 1
        Next
        ms.WriteByte(255)
        For Each o In opts
            ms.Write(o, 1, o.Length - 1)
        Next
        Return ms.ToArray()
    End Function

    ' LOGIN7: any login is accepted. The answer names the database, collation and packet size.
    Private Function LoginReply(m As Byte()) As Byte()
        Dim ver = BitConverter.ToUInt32(m, 4)
        Dim size = BitConverter.ToInt32(m, 8)
        If size >= 512 AndAlso size <= 32767 Then packetSize = size
        Dim dbOff = BitConverter.ToUInt16(m, 68), dbLen = BitConverter.ToUInt16(m, 70)
        Dim db = Encoding.Unicode.GetString(m, dbOff, dbLen * 2)
        ' Any database name is accepted, even one that does not exist, which SQL Server refuses at
        ' login; an empty name becomes master.
        If db = "" Then db = "master"
        Dim w As New TokenWriter()
        w.EnvChange(1, db, "master")
        w.EnvCollation()
        ' LOGINACK: interface 1, the client's TDS version (sent back high byte first), name, version.
        Dim name = "Microsoft SQL Server"
        w.B(&HAD) : w.U16(1 + 4 + 1 + name.Length * 2 + 4) : w.B(1)
        w.B(CByte(ver >> 24)) : w.B(CByte((ver >> 16) And 255)) : w.B(CByte((ver >> 8) And 255)) : w.B(CByte(ver And 255))
        w.BVarChar(name)
        ' The reported server version is always 15.0.2000, whatever the client sent.
        w.B(15) : w.B(0) : w.B(7) : w.B(208)
        w.EnvChange(4, packetSize.ToString(), packetSize.ToString())
        w.Done(&HFD, 0, 0, 0)
        Return w.ToArray()
    End Function

    ' SQL batch: ALL_HEADERS, then the text.
    Private Function Batch(m As Byte()) As Byte()
        Dim h = BitConverter.ToInt32(m, 0)
        Dim sql = Encoding.Unicode.GetString(m, h, m.Length - h)
        Return Db.Run(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
    End Function

    ' RPC: sp_executesql (id 10 or by name) with @stmt, @params and the parameter values.
    Private Function Rpc(m As Byte()) As Byte()
        Dim r As New ParamReader(m, BitConverter.ToInt32(m, 0))
        Dim nameLen = r.U16()
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = "#" & r.U16()
        Else
            proc = r.Str(nameLen)
        End If
        r.U16() ' option flags
        Dim values As New List(Of Object)
        Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.Pos < m.Length
            If m(r.Pos) = &H80 OrElse m(r.Pos) = &HFF Then Exit While ' a second RPC in the batch is not used
            Dim pname = r.Str(r.B())
            r.B() ' status flags
            Dim v = r.Value()
            values.Add(v)
            If pname <> "" Then ps(pname) = v
        End While
        If proc.ToLower() = "sp_executesql" OrElse proc = "#10" Then
            Return Db.Run(CStr(values(0)), ps, True)
        End If
        Dim w As New TokenWriter()
        ' Any other procedure name gets error number 50000 here, whereas SQL Server reports 2812
        ' for a missing procedure; sp_reset_connection only gets a return status, with none of the
        ' session-state reset SQL Server performs.
        If proc.ToLower() <> "sp_reset_connection" Then w.ErrorToken("Could not find stored procedure '" & proc & "'.")
        w.B(&H79) : w.I32(0)
        w.Done(&HFE, 0, 0, 0)
        Return w.ToArray()
    End Function
End Class

' Reads RPC parameter values (TYPE_INFO followed by the value) as .NET objects.
Public Class ParamReader
    Private ReadOnly m As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), start As Integer)
        m = data : Pos = start
    End Sub

    Public Function B() As Integer
        Pos += 1 : Return m(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(m, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(m, Pos - 4)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(m, Pos, r, 0, n)
        Pos += n
        Return r
    End Function
    Public Function Str(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(m, Pos - chars * 2, chars * 2)
    End Function

    Public Function Value() As Object
        Dim t = B()
        Select Case t
            Case &H1F : Return Nothing
            Case &H30, &H32, &H34, &H38, &H7F, &H3A, &H3B, &H3D, &H3E ' fixed length
                Dim len = If(t = &H30 OrElse t = &H32, 1, If(t = &H34, 2, If(t = &H7F OrElse t = &H3D OrElse t = &H3E, 8, 4)))
                Return Fixed(t, Bytes(len))
            Case &H26, &H68, &H6D, &H6F, &H24 ' INTN BITN FLTN DATETIMN GUID: 1-byte length
                B()
                Dim len = B()
                If len = 0 Then Return Nothing
                Dim d = Bytes(len)
                If t = &H24 Then Return New Guid(d).ToString()
                If t = &H26 Then Return Fixed(If(len = 1, &H30, If(len = 2, &H34, If(len = 4, &H38, &H7F))), d)
                If t = &H68 Then Return Fixed(&H32, d)
                If t = &H6D Then Return Fixed(If(len = 4, &H3B, &H3E), d)
                Return Fixed(If(len = 4, &H3A, &H3D), d)
            Case &H6A, &H6C ' DECIMAL / NUMERIC
                B() : B()
                Dim scale = B()
                Dim len = B()
                If len = 0 Then Return Nothing
                Dim sign = B()
                Dim mag = Bytes(len - 1)
                Dim v As Decimal = 0
                For i = mag.Length - 1 To 0 Step -1
                    v = v * 256 + mag(i)
                Next
                v = v / CDec(Math.Pow(10, scale))
                Return CDbl(If(sign = 0, -v, v))
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF ' USHORTLEN types, maybe PLP
                Dim max = U16()
                If t = &HA7 OrElse t = &HAF OrElse t = &HE7 OrElse t = &HEF Then Bytes(5)
                Dim d As Byte()
                If max = &HFFFF Then
                    d = Plp()
                Else
                    Dim len = U16()
                    d = If(len = &HFFFF, Nothing, Bytes(len))
                End If
                Return Decode(t, d)
            Case &H22, &H23, &H63 ' IMAGE TEXT NTEXT
                I32()
                If t <> &H22 Then Bytes(5)
                Dim len = I32()
                Return Decode(t, If(len = -1, Nothing, Bytes(len)))
        End Select
        ' A parameter of any other type throws, and Run catches it and closes the whole connection
        ' instead of answering the request with an error as SQL Server would.
        Throw New Exception("Unsupported parameter type 0x" & Hex(t))
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(m, Pos)
        Pos += 8
        If total = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(m, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function Decode(t As Integer, d As Byte()) As Object
        If d Is Nothing Then Return Nothing
        Select Case t
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(d)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(d)
        End Select
        Return d
    End Function

    Private Shared Function Fixed(t As Integer, d As Byte()) As Object
        Select Case t
            Case &H30 : Return CLng(d(0))
            Case &H32 : Return CLng(If(d(0) <> 0, 1, 0))
            Case &H34 : Return CLng(BitConverter.ToInt16(d, 0))
            Case &H38 : Return CLng(BitConverter.ToInt32(d, 0))
            Case &H7F : Return BitConverter.ToInt64(d, 0)
            Case &H3B : Return CDbl(BitConverter.ToSingle(d, 0))
            Case &H3E : Return BitConverter.ToDouble(d, 0)
            Case &H3A : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
            Case Else ' datetime: days since 1900 and 1/300 seconds
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) / 0.3))
        End Select
    End Function
End Class

' Builds a token stream (little-endian) for replies.
Public Class TokenWriter
    Private ReadOnly ms As New MemoryStream()

    Public Sub B(v As Integer)
        ms.WriteByte(CByte(v And 255))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(d As Byte())
        ms.Write(d, 0, d.Length)
    End Sub
    Public Sub BVarChar(v As String)
        B(v.Length) : Bytes(Encoding.Unicode.GetBytes(v))
    End Sub
    Public Sub UsVarChar(v As String)
        U16(v.Length) : Bytes(Encoding.Unicode.GetBytes(v))
    End Sub
    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        B(&HE3) : U16(3 + (newValue.Length + oldValue.Length) * 2) : B(type)
        BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly Collation As Byte() = {9, 4, 208, 0, 52}
    Public Sub EnvCollation()
        B(&HE3) : U16(8) : B(7) : B(5) : Bytes(Collation) : B(0)
    End Sub

    ' DONE (FD), DONEPROC (FE) or DONEINPROC (FF).
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Sub ErrorToken(msg As String, Optional number As Integer = 50000)
        If msg.Length > 2000 Then msg = msg.Substring(0, 2000)
        Dim server = "sqlstandin"
        B(&HAA) : U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        I32(number) : B(1) : B(16)
        UsVarChar(msg) : BVarChar(server) : BVarChar("") : I32(1)
    End Sub
End Class
