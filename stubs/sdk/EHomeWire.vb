' Stands in for the vendor's EHome SDK: line/frame helpers shared by the loopback CMS, alarm and storage engines.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>The wire format: UTF-8 header lines ending in "\n", then raw bodies of a stated length.</summary>
Friend NotInheritable Class EHomeWire

    Private Const MaxLineBytes As Integer = 64 * 1024

    ''' <summary>One header line without its "\n" (and any "\r"); Nothing at end of stream.</summary>
    Friend Shared Function ReadLine(ByVal s As Stream) As String
        Dim buf As New MemoryStream()
        Do
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Return If(buf.Length = 0, Nothing, Encoding.UTF8.GetString(buf.ToArray()))
            If b = 10 Then Exit Do
            If buf.Length >= MaxLineBytes Then Throw New InvalidDataException("header line too long")
            buf.WriteByte(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(buf.ToArray()).TrimEnd(ChrW(13))
    End Function

    Friend Shared Function ReadExact(ByVal s As Stream, ByVal n As Integer) As Byte()
        Dim data(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = s.Read(data, got, n - got)
            If r <= 0 Then Throw New EndOfStreamException()
            got += r
        End While
        Return data
    End Function

    Friend Shared Sub WriteFrame(ByVal s As Stream, ByVal header As String, Optional ByVal body As Byte() = Nothing)
        Dim h As Byte() = Encoding.UTF8.GetBytes(header & vbLf)
        Dim all(h.Length + If(body Is Nothing, 0, body.Length) - 1) As Byte
        h.CopyTo(all, 0)
        If body IsNot Nothing Then body.CopyTo(all, h.Length)
        s.Write(all, 0, all.Length)
        s.Flush()
    End Sub

    ''' <summary>The endpoint named by an EHome address: its IP text ("" or 0.0.0.0 = any) and its port.</summary>
    Friend Shared Function EndPointOf(ByVal addr As HCEHomePublic.NET_EHOME_IPADDRESS) As IPEndPoint
        Dim text As String = addr.IPString()
        Dim ip As IPAddress = Nothing
        If text = "" Then
            ip = IPAddress.Any
        ElseIf Not IPAddress.TryParse(text, ip) Then
            ip = Array.Find(Dns.GetHostAddresses(text), Function(a) a.AddressFamily = AddressFamily.InterNetwork)
            If ip Is Nothing Then Throw New ArgumentException("no IPv4 address for " & text)
        End If
        Return New IPEndPoint(ip, addr.PortNumber())
    End Function

    ''' <summary>Stops every listener whose handle is in keys (read under gate), one by one.</summary>
    Friend Shared Sub StopEach(ByVal gate As Object, ByVal keys As IEnumerable(Of Integer), ByVal stopOne As Func(Of Integer, Boolean))
        Dim ids As List(Of Integer)
        SyncLock gate
            ids = New List(Of Integer)(keys)
        End SyncLock
        For Each h In ids
            stopOne(h)
        Next
    End Sub

    ''' <summary>Accepts connections on socket on its own thread until accepting fails while isStopped() holds; each
    ''' connection goes to session on a thread of its own.</summary>
    Friend Shared Sub AcceptEach(ByVal name As String, ByVal socket As TcpListener, ByVal isStopped As Func(Of Boolean), ByVal session As Action(Of TcpClient))
        StartBackground(name & " accept", Sub() AcceptLoop(name, socket, isStopped, session))
    End Sub

    Private Shared Sub AcceptLoop(ByVal name As String, ByVal socket As TcpListener, ByVal isStopped As Func(Of Boolean), ByVal session As Action(Of TcpClient))
        Do
            Dim c As TcpClient
            Try
                c = socket.AcceptTcpClient()
            Catch
                If isStopped() Then Exit Do
                Thread.Sleep(100)
                Continue Do
            End Try
            StartBackground(name & " session", Sub() session(c))
        Loop
    End Sub

    Friend Shared Sub StartBackground(ByVal name As String, ByVal work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Name = name
        t.Start()
    End Sub

    Friend Shared Sub Quietly(ByVal action As Action)
        Try
            action()
        Catch
        End Try
    End Sub

End Class
