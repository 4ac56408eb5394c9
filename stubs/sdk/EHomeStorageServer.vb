' Stands in for the vendor's EHome SDK (the storage engine behind HCEHomeSS): pictures uploaded over loopback TCP.
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>Device -> SDK: "STORE fileName length\n" + bytes (several per connection allowed); the SDK answers "OK\n" or "FAIL\n".</summary>
Friend NotInheritable Class EHomeStorageServer

    Private Const MaxFile As Integer = 64 * 1024 * 1024
    Private Const FilePathBufferSize As Integer = 512

    Private Shared ReadOnly Gate As New Object()
    Private Shared ReadOnly StoreOneAtATime As New Object()
    Private Shared ReadOnly Listeners As New Dictionary(Of Integer, Listener)()
    Private Shared _nextHandle As Integer = 0

    Private Class Listener
        Public Handle As Integer
        Public Socket As TcpListener
        Public Callback As HCEHomeSS.EHomeSSStorageCallBack   ' held here so the GC keeps it
        Public UserData As IntPtr
        Public Stopped As Boolean
        Public ReadOnly Clients As New List(Of TcpClient)()
    End Class

    Friend Shared Function StartListen(ByRef param As HCEHomeSS.NET_EHOME_SS_LISTEN_PARAM) As Integer
        If param.fnSStorageCb Is Nothing Then Return -1
        Dim l As New Listener With {.Callback = param.fnSStorageCb, .UserData = param.pUserData}
        Try
            l.Socket = New TcpListener(EHomeWire.EndPointOf(param.struAddress))
            l.Socket.Start()
        Catch
            Return -1
        End Try
        SyncLock Gate
            l.Handle = _nextHandle
            _nextHandle += 1
            Listeners(l.Handle) = l
        End SyncLock
        EHomeWire.AcceptEach("EHome storage " & l.Handle, l.Socket, Function() l.Stopped, Sub(c) Session(l, c))
        Return l.Handle
    End Function

    Friend Shared Function StopListen(ByVal handle As Integer) As Boolean
        Dim l As Listener = Nothing
        Dim open As List(Of TcpClient)
        SyncLock Gate
            If Not Listeners.TryGetValue(handle, l) Then Return False
            Listeners.Remove(handle)
            l.Stopped = True
            open = New List(Of TcpClient)(l.Clients)
        End SyncLock
        EHomeWire.Quietly(Sub() l.Socket.Stop())
        For Each c In open
            EHomeWire.Quietly(Sub() c.Close())
        Next
        Return True
    End Function

    Friend Shared Sub StopAll()
        EHomeWire.StopEach(Gate, Listeners.Keys, AddressOf StopListen)
    End Sub

    Private Shared Sub Session(ByVal l As Listener, ByVal c As TcpClient)
        Try
            SyncLock Gate
                If l.Stopped Then Return
                l.Clients.Add(c)
            End SyncLock
            Dim s As NetworkStream = c.GetStream()
            Do
                Dim line As String = EHomeWire.ReadLine(s)
                If line Is Nothing Then Exit Do
                ' "STORE <fileName> <length>": the name is everything between the verb and the last space.
                Dim lastSpace As Integer = line.LastIndexOf(" "c)
                Dim length As Integer
                If Not line.StartsWith("STORE ") OrElse lastSpace <= 6 _
                   OrElse Not Integer.TryParse(line.Substring(lastSpace + 1), length) OrElse length < 0 OrElse length > MaxFile Then Exit Do
                Dim name As String = line.Substring(6, lastSpace - 6)
                Dim data As Byte() = EHomeWire.ReadExact(s, length)
                EHomeWire.WriteFrame(s, If(CallStore(l, name, data), "OK", "FAIL"))
            Loop
        Catch
        Finally
            SyncLock Gate
                l.Clients.Remove(c)
            End SyncLock
            EHomeWire.Quietly(Sub() c.Close())
        End Try
    End Sub

    ''' <summary>pFileName: the name's bytes and a NUL; pFileBuf: the file (IntPtr.Zero when empty); pFilepath: a zeroed 512-byte buffer.</summary>
    Private Shared Function CallStore(ByVal l As Listener, ByVal name As String, ByVal data As Byte()) As Boolean
        Dim nameBytes As Byte() = Encoding.UTF8.GetBytes(name & ChrW(0))
        Dim pName As IntPtr = Marshal.AllocHGlobal(nameBytes.Length)
        Dim pBuf As IntPtr = If(data.Length > 0, Marshal.AllocHGlobal(data.Length), IntPtr.Zero)
        Dim pPath As IntPtr = Marshal.AllocHGlobal(FilePathBufferSize)
        Try
            Marshal.Copy(nameBytes, 0, pName, nameBytes.Length)
            If data.Length > 0 Then Marshal.Copy(data, 0, pBuf, data.Length)
            Marshal.Copy(New Byte(FilePathBufferSize - 1) {}, 0, pPath, FilePathBufferSize)
            SyncLock StoreOneAtATime
                Return l.Callback(l.Handle, pName, pBuf, data.Length, pPath, l.UserData)
            End SyncLock
        Catch
            Return False
        Finally
            Marshal.FreeHGlobal(pName)
            If pBuf <> IntPtr.Zero Then Marshal.FreeHGlobal(pBuf)
            Marshal.FreeHGlobal(pPath)
        End Try
    End Function

End Class
