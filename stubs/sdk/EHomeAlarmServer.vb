' Stands in for the vendor's EHome SDK (the alarm engine behind HCEHomeAlarm): each UDP datagram is one alarm's XML.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Friend NotInheritable Class EHomeAlarmServer

    Private Shared ReadOnly Gate As New Object()
    Private Shared ReadOnly DeliverOneAtATime As New Object()    ' alarms reach the program serially
    Private Shared ReadOnly Listeners As New Dictionary(Of Integer, Listener)()
    Private Shared _nextHandle As Integer = 0

    Private Class Listener
        Public Handle As Integer
        Public Udp As UdpClient                          ' Nothing for TCP/MQTT: those only get a handle
        Public Callback As HCEHomeAlarm.EHomeMsgCallBack ' held here so the GC keeps it
        Public UserData As IntPtr
        Public Stopped As Boolean
    End Class

    Friend Shared Function StartListen(ByRef param As HCEHomeAlarm.NET_EHOME_ALARM_LISTEN_PARAM) As Integer
        If param.fnMsgCb Is Nothing Then Return -1
        Dim l As New Listener With {.Callback = param.fnMsgCb, .UserData = param.pUserData}
        If param.byProtocolType = 1 Then
            Try
                l.Udp = New UdpClient(EHomeWire.EndPointOf(param.struAddress))
            Catch
                Return -1
            End Try
        End If
        SyncLock Gate
            l.Handle = _nextHandle
            _nextHandle += 1
            Listeners(l.Handle) = l
        End SyncLock
        If l.Udp IsNot Nothing Then EHomeWire.StartBackground("EHome alarm UDP " & l.Handle, Sub() ReceiveLoop(l))
        Return l.Handle
    End Function

    Friend Shared Function StopListen(ByVal handle As Integer) As Boolean
        Dim l As Listener = Nothing
        SyncLock Gate
            If Not Listeners.TryGetValue(handle, l) Then Return False
            Listeners.Remove(handle)
            l.Stopped = True
        End SyncLock
        If l.Udp IsNot Nothing Then EHomeWire.Quietly(Sub() l.Udp.Close())
        Return True
    End Function

    Friend Shared Sub StopAll()
        EHomeWire.StopEach(Gate, Listeners.Keys, AddressOf StopListen)
    End Sub

    Private Shared Sub ReceiveLoop(ByVal l As Listener)
        Do
            Dim xml As Byte()
            Try
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                xml = l.Udp.Receive(from)
            Catch
                If l.Stopped Then Exit Do
                Threading.Thread.Sleep(10)        ' e.g. an ICMP "port unreachable" echo on Windows; try again
                Continue Do
            End Try
            If xml.Length > 0 Then Deliver(l, xml)
        Loop
    End Sub

    ''' <summary>NET_EHOME_ALARM_MSG {dwAlarmType 11, pXmlBuf = the exact bytes, dwXmlBufLen = their count (no NUL)} to the callback.</summary>
    Private Shared Sub Deliver(ByVal l As Listener, ByVal xml As Byte())
        ' sSerialNumber is left all zero here, whereas the SDK fills it with the serial number of
        ' the device that sent the alarm.
        Dim msg As New HCEHomeAlarm.NET_EHOME_ALARM_MSG With {
            .dwAlarmType = HCEHomeAlarm.EHOME_ALARM_ACS,
            .dwXmlBufLen = CUInt(xml.Length),
            .sSerialNumber = New Byte(11) {},
            .byRes = New Byte(19) {}}
        Dim pXml As IntPtr = Marshal.AllocHGlobal(xml.Length)
        Dim pMsg As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(msg))
        Try
            Marshal.Copy(xml, 0, pXml, xml.Length)
            msg.pXmlBuf = pXml
            Marshal.StructureToPtr(msg, pMsg, False)
            SyncLock DeliverOneAtATime
                l.Callback(l.Handle, pMsg, l.UserData)
            End SyncLock
        Catch
        Finally
            Marshal.FreeHGlobal(pMsg)
            Marshal.FreeHGlobal(pXml)
        End Try
    End Sub

End Class
