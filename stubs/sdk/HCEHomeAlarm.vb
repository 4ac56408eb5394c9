' Stands in for the vendor's EHome SDK wrapper (HCEHomeAlarm): alarm XML received as UDP datagrams on loopback.
Imports System.Runtime.InteropServices

Public Class HCEHomeAlarm

    Public Const EHOME_ALARM_ACS As UInteger = 11

    Public Delegate Function EHomeMsgCallBack(ByVal iHandle As Integer, ByVal pAlarmMsg As IntPtr, ByVal pUser As IntPtr) As Boolean

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_ALARM_MSG
        Public dwAlarmType As UInteger
        Public pAlarmInfo As IntPtr
        Public dwAlarmInfoLen As UInteger
        Public pXmlBuf As IntPtr
        Public dwXmlBufLen As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)>
        Public sSerialNumber As Byte()
        Public pHttpUrl As IntPtr
        Public dwHttpUrlLen As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_ALARM_LISTEN_PARAM
        Public struAddress As HCEHomePublic.NET_EHOME_IPADDRESS
        Public fnMsgCb As EHomeMsgCallBack
        Public pUserData As IntPtr
        Public byProtocolType As Byte   ' 0 TCP, 1 UDP, 2 MQTT
        Public byUseCmsPort As Byte
        Public byUseThreadPool As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=29)>
        Public byRes As Byte()

        Public Sub Init()
            struAddress.Init()
            byRes = New Byte(28) {}
        End Sub
    End Structure

    Public Shared Function NET_EALARM_Init() As Boolean
        Return True
    End Function

    Public Shared Function NET_EALARM_Fini() As Boolean
        EHomeAlarmServer.StopAll()
        Return True
    End Function

    ''' <summary>
    ''' The setting is ignored and True is returned, whereas the SDK applies it to its alarm
    ''' listeners.
    ''' </summary>
    Public Shared Function NET_EALARM_SetSDKLocalCfg(ByVal enumType As HCEHomePublic.NET_EHOME_LOCAL_CFG_TYPE, ByVal lpInBuff As IntPtr) As Boolean
        Return True
    End Function

    Public Shared Function NET_EALARM_SetLogToFile(ByVal iLogLevel As Integer, ByVal strLogDir As String, ByVal bAutoDel As Boolean) As Boolean
        Return True
    End Function

    Public Shared Function NET_EALARM_GetBuildVersion() As UInteger
        Return &H5000000UI
    End Function

    ''' <summary>
    ''' No key is kept and True is returned, whereas the SDK records the session key for that
    ''' device.
    ''' </summary>
    Public Shared Function NET_EALARM_SetDeviceSessionKey(ByRef pDeviceKey As HCEHomePublic.NET_EHOME_DEV_SESSIONKEY) As Boolean
        Return True
    End Function

    ''' <summary>UDP (byProtocolType 1) gets a listener; TCP/MQTT only get a handle. Returns -1 on failure.</summary>
    Public Shared Function NET_EALARM_StartListen(ByRef pAlarmListenParam As NET_EHOME_ALARM_LISTEN_PARAM) As Integer
        Return EHomeAlarmServer.StartListen(pAlarmListenParam)
    End Function

    Public Shared Function NET_EALARM_StopListen(ByVal iListenHandle As Integer) As Boolean
        Return EHomeAlarmServer.StopListen(iListenHandle)
    End Function

End Class
