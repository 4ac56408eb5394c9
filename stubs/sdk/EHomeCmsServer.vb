' Stands in for the vendor's EHome SDK (the CMS engine behind HCEHomeCMS): devices register over loopback TCP, PTXML requests go to them.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

''' <summary>
''' Device -> SDK: "REGISTER deviceID serial\n"; the SDK answers "OK iUserID\n" or "DENY\n".
''' SDK -> device: "REQ seq METHOD url bodyLength\n" + body; the device answers "RSP seq status bodyLength\n" + body.
''' </summary>
Friend NotInheritable Class EHomeCmsServer

    Friend Const ReplyTimeoutMs As Integer = 10000
    Private Const QueueTimeoutMs As Integer = 60000
    Private Const MaxBody As Integer = 64 * 1024 * 1024
    Private Const RegInBufferSize As Integer = 512

    <ThreadStatic> Private Shared _lastError As Integer

    Private Shared ReadOnly Gate As New Object()
    ''' <summary>Registration callbacks run one at a time, as from one SDK callback thread.</summary>
    Private Shared ReadOnly CallbackGate As New Object()
    Private Shared ReadOnly Listeners As New Dictionary(Of Integer, Listener)()
    Private Shared ReadOnly Devices As New Dictionary(Of Integer, Device)()
    Private Shared _nextListen As Integer = 0
    Private Shared _nextUserID As Integer = -1

    Private Class Listener
        Public Handle As Integer
        Public Socket As TcpListener
        Public Callback As HCEHomeCMS.DEVICE_REGISTER_CB   ' held here so the GC keeps it
        Public UserData As IntPtr
        Public Stopped As Boolean
    End Class

    Private Class Device
        Public UserID As Integer
        Public Owner As Listener
        Public Client As TcpClient
        Public Stream As NetworkStream
        Public ReadOnly Turn As New SemaphoreSlim(0, 1)   ' one request at a time; the registration holds it first
        Public ReadOnly Sync As New Object()
        Public Online As Boolean
        Public Closed As Boolean
        Public NextSeq As Integer
        Public PendingSeq As Integer = -1
        Public Reply As Byte()
        Public ReadOnly ReplyArrived As New ManualResetEventSlim(False)
    End Class

    Friend Shared ReadOnly Property LastError As Integer
        Get
            Return _lastError
        End Get
    End Property

    Private Shared Function Fail(ByVal code As Integer) As Boolean
        _lastError = code
        Return False
    End Function

    Friend Shared Function Init() As Boolean
        _lastError = HCEHomeCMS.NET_EHOME_NOERROR
        Return True
    End Function

    Friend Shared Sub Fini()
        EHomeWire.StopEach(Gate, Listeners.Keys, AddressOf StopListen)
    End Sub

    Friend Shared Function StartListen(ByRef param As HCEHomeCMS.NET_EHOME_CMS_LISTEN_PARAM) As Integer
        If param.fnCB Is Nothing Then Fail(HCEHomeCMS.NET_EHOME_PARAMETER_ERROR) : Return -1
        Dim l As New Listener With {.Callback = param.fnCB, .UserData = param.pUserData}
        Try
            l.Socket = New TcpListener(EHomeWire.EndPointOf(param.struAddress))
            l.Socket.Start()
        Catch ex As Exception
            Fail(If(TypeOf ex Is SocketException, HCEHomeCMS.NET_EHOME_BIND_ERROR, HCEHomeCMS.NET_EHOME_PARAMETER_ERROR))
            Return -1
        End Try
        SyncLock Gate
            l.Handle = _nextListen
            _nextListen += 1
            Listeners(l.Handle) = l
        End SyncLock
        EHomeWire.AcceptEach("EHome CMS " & l.Handle, l.Socket, Function() l.Stopped, Sub(c) Session(l, c))
        _lastError = HCEHomeCMS.NET_EHOME_NOERROR
        Return l.Handle
    End Function

    ''' <summary>Stops the listener and drops its devices' connections, with no offline callback (the server is going away).</summary>
    Friend Shared Function StopListen(ByVal handle As Integer) As Boolean
        Dim l As Listener = Nothing
        Dim drop As New List(Of Device)()
        SyncLock Gate
            If Not Listeners.TryGetValue(handle, l) Then Return Fail(HCEHomeCMS.NET_EHOME_PARAMETER_ERROR)
            Listeners.Remove(handle)
            l.Stopped = True
            For Each d In Devices.Values
                If d.Owner Is l Then drop.Add(d)
            Next
        End SyncLock
        EHomeWire.Quietly(Sub() l.Socket.Stop())
        For Each d In drop
            CloseDevice(d, True)
        Next
        Return True
    End Function

    ''' <summary>One device connection: registration, then the device's replies until the socket closes.</summary>
    Private Shared Sub Session(ByVal l As Listener, ByVal c As TcpClient)
        Dim d As Device = Nothing
        Dim registering As Boolean = False      ' while True, d.Turn is held by the registration
        Try
            c.NoDelay = True
            c.SendTimeout = ReplyTimeoutMs
            Dim s As NetworkStream = c.GetStream()
            Dim p As String() = If(EHomeWire.ReadLine(s), "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If p.Length < 2 OrElse p(0) <> "REGISTER" Then Return
            d = New Device With {.Owner = l, .Client = c, .Stream = s}
            registering = True
            SyncLock Gate
                If l.Stopped Then Return
                _nextUserID += 1
                d.UserID = _nextUserID
                Devices(d.UserID) = d      ' requests for this id wait on d.Turn until the registration is done
            End SyncLock

            If Not CallRegister(l, d, p(1), If(p.Length > 2, p(2), ""), CType(c.Client.RemoteEndPoint, IPEndPoint)) Then
                EHomeWire.Quietly(Sub() EHomeWire.WriteFrame(s, "DENY"))
                Return
            End If
            d.Online = True
            EHomeWire.WriteFrame(s, "OK " & d.UserID)
            registering = False
            d.Turn.Release()
            ReadReplies(d)
        Catch
        Finally
            If d Is Nothing Then
                EHomeWire.Quietly(Sub() c.Close())
            Else
                CloseDevice(d, False)
                If registering Then d.Turn.Release()   ' requests that waited now see the device closed
            End If
        End Try
    End Sub

    Private Shared Function CallRegister(ByVal l As Listener, ByVal d As Device, ByVal deviceID As String, ByVal serial As String, ByVal peer As IPEndPoint) As Boolean
        Dim info As New HCEHomeCMS.NET_EHOME_DEV_REG_INFO_V12()
        info.Init()
        With info.struRegInfo
            Dim id As Byte() = Encoding.UTF8.GetBytes(deviceID)
            Array.Copy(id, .byDeviceID, Math.Min(id.Length, .byDeviceID.Length - 1))
            Dim sn As Byte() = Encoding.UTF8.GetBytes(serial)
            Array.Copy(sn, .sDeviceSerial, Math.Min(sn.Length, .sDeviceSerial.Length - 1))   ' longer serials are cut to 12 bytes
            .byDevProtocolVersion(0) = 5      ' neither 2 nor 4: the program treats the device as EHome 5.0
            .dwSize = CUInt(Marshal.SizeOf(GetType(HCEHomeCMS.NET_EHOME_DEV_REG_INFO)))
            Dim ip As String = peer.Address.ToString()
            ip.CopyTo(0, .struDevAdd.szIP, 0, Math.Min(ip.Length, 127))
            .struDevAdd.wPort = CShort(If(peer.Port > 32767, peer.Port - 65536, peer.Port))
        End With

        Dim outLen As Integer = Marshal.SizeOf(info)
        Dim inLen As Integer = Math.Max(RegInBufferSize, Marshal.SizeOf(GetType(HCEHomeCMS.NET_EHOME_SERVER_INFO_V50)))
        Dim pOut As IntPtr = Marshal.AllocHGlobal(outLen)
        Dim pIn As IntPtr = Marshal.AllocHGlobal(inLen)
        Try
            Marshal.StructureToPtr(info, pOut, False)
            Marshal.Copy(New Byte(inLen - 1) {}, 0, pIn, inLen)
            SyncLock CallbackGate
                Return l.Callback(d.UserID, 0, pOut, CUInt(outLen), pIn, CUInt(inLen), l.UserData)
            End SyncLock
        Catch
            Return False
        Finally
            Marshal.FreeHGlobal(pOut)
            Marshal.FreeHGlobal(pIn)
        End Try
    End Function

    Private Shared Sub ReadReplies(ByVal d As Device)
        Do
            Dim line As String = EHomeWire.ReadLine(d.Stream)
            If line Is Nothing Then Return
            Dim p As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If p.Length < 4 OrElse p(0) <> "RSP" Then Continue Do   ' not part of the protocol: ignored
            Dim seq, status, length As Integer
            If Not (Integer.TryParse(p(1), seq) AndAlso Integer.TryParse(p(2), status) AndAlso Integer.TryParse(p(3), length)) _
               OrElse length < 0 OrElse length > MaxBody Then Return
            Dim body As Byte() = EHomeWire.ReadExact(d.Stream, length)
            SyncLock d.Sync
                If seq = d.PendingSeq Then     ' a late reply to a timed-out request is dropped
                    d.Reply = body
                    d.PendingSeq = -1
                    d.ReplyArrived.Set()
                End If
            End SyncLock
        Loop
    End Sub

    ''' <summary>Closes the connection once. A device that was online, and was not dropped by the SDK itself, gets the offline callback (type 1).</summary>
    Private Shared Sub CloseDevice(ByVal d As Device, ByVal bySdk As Boolean)
        SyncLock Gate
            If d.Closed Then Return
            d.Closed = True
            Dim cur As Device = Nothing
            If Devices.TryGetValue(d.UserID, cur) AndAlso cur Is d Then Devices.Remove(d.UserID)
        End SyncLock
        SyncLock d.Sync
            d.ReplyArrived.Set()             ' wakes a waiting request, which then sees Closed
        End SyncLock
        EHomeWire.Quietly(Sub() d.Client.Close())
        If d.Online AndAlso Not bySdk Then
            SyncLock CallbackGate
                EHomeWire.Quietly(Sub() d.Owner.Callback(d.UserID, 1, IntPtr.Zero, 0, IntPtr.Zero, 0, d.Owner.UserData))
            End SyncLock
        End If
    End Sub

    ''' <summary>NET_ECMS_Get/Put/Post/DeletePTXMLConfig: sends the request to the device and writes its reply into pOutBuffer.</summary>
    Friend Shared Function PassThrough(ByVal iUserID As Integer, ByVal method As String, ByVal pParam As IntPtr) As Boolean
        If pParam = IntPtr.Zero Then Return Fail(HCEHomeCMS.NET_EHOME_PARAMETER_ERROR)
        Dim req As HCEHomeCMS.NET_EHOME_PTXML_PARAM
        Dim url As String
        Dim body As Byte() = New Byte() {}
        Try
            req = CType(Marshal.PtrToStructure(pParam, GetType(HCEHomeCMS.NET_EHOME_PTXML_PARAM)), HCEHomeCMS.NET_EHOME_PTXML_PARAM)
            If req.pRequestUrl = IntPtr.Zero OrElse req.dwRequestUrlLen = 0 Then Return Fail(HCEHomeCMS.NET_EHOME_PARAMETER_ERROR)
            Dim u(CInt(req.dwRequestUrlLen) - 1) As Byte
            Marshal.Copy(req.pRequestUrl, u, 0, u.Length)
            url = Encoding.UTF8.GetString(u).TrimEnd(ChrW(0))
            If url.Trim() = "" OrElse url.IndexOfAny(New Char() {ChrW(10), ChrW(13)}) >= 0 Then Return Fail(HCEHomeCMS.NET_EHOME_PARAMETER_ERROR)
            If method <> "GET" AndAlso req.pInBuffer <> IntPtr.Zero AndAlso req.dwInSize > 0 Then
                body = New Byte(CInt(req.dwInSize) - 1) {}
                Marshal.Copy(req.pInBuffer, body, 0, body.Length)
            End If
        Catch
            Return Fail(HCEHomeCMS.NET_EHOME_PARAMETER_ERROR)
        End Try

        Dim d As Device = Nothing
        SyncLock Gate
            If Not Devices.TryGetValue(iUserID, d) Then Return Fail(HCEHomeCMS.NET_EHOME_USERNOTEXIST)
        End SyncLock
        If Not d.Turn.Wait(QueueTimeoutMs) Then Return Fail(HCEHomeCMS.NET_EHOME_NETWORK_RECV_TIMEOUT)
        Try
            Dim reply As Byte() = Exchange(d, method, url, body)
            If reply Is Nothing Then Return False
            WriteOut(req, reply)
            _lastError = HCEHomeCMS.NET_EHOME_NOERROR
            Return True
        Finally
            d.Turn.Release()
        End Try
    End Function

    ''' <summary>One request and its reply; Nothing (with the last error set) when the device is gone or too slow.</summary>
    Private Shared Function Exchange(ByVal d As Device, ByVal method As String, ByVal url As String, ByVal body As Byte()) As Byte()
        Dim seq As Integer
        SyncLock d.Sync
            If d.Closed Then Fail(HCEHomeCMS.NET_EHOME_NETWORK_FAIL_CONNECT) : Return Nothing
            d.NextSeq += 1
            seq = d.NextSeq
            d.PendingSeq = seq
            d.Reply = Nothing
            d.ReplyArrived.Reset()
        End SyncLock
        Try
            EHomeWire.WriteFrame(d.Stream, "REQ " & seq & " " & method & " " & url & " " & body.Length, body)
        Catch
            EHomeWire.Quietly(Sub() d.Client.Close())   ' the session thread notices and reports the device offline
            Fail(HCEHomeCMS.NET_EHOME_NETWORK_FAIL_CONNECT)
            Return Nothing
        End Try
        Dim arrived As Boolean = d.ReplyArrived.Wait(ReplyTimeoutMs)
        SyncLock d.Sync
            If d.Reply IsNot Nothing Then Return d.Reply
            d.PendingSeq = -1
            Fail(If(arrived, HCEHomeCMS.NET_EHOME_NETWORK_FAIL_CONNECT, HCEHomeCMS.NET_EHOME_NETWORK_RECV_TIMEOUT))
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>At most dwOutSize reply bytes go to pOutBuffer; the rest of the buffer is zeroed.</summary>
    Private Shared Sub WriteOut(ByVal req As HCEHomeCMS.NET_EHOME_PTXML_PARAM, ByVal reply As Byte())
        If req.pOutBuffer = IntPtr.Zero OrElse req.dwOutSize = 0 Then Return
        Dim size As Integer = CInt(Math.Min(CLng(req.dwOutSize), Integer.MaxValue))
        Dim out(size - 1) As Byte
        Array.Copy(reply, out, Math.Min(reply.Length, size))
        Marshal.Copy(out, 0, req.pOutBuffer, size)
    End Sub

End Class
