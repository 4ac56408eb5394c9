' Stands in for the vendor's EHome SDK wrapper (HCEHomeCMS): device registration and ISAPI pass-through over loopback TCP.
Imports System.Runtime.InteropServices

Public Class HCEHomeCMS

    ' Error codes returned by NET_ECMS_GetLastError (chosen for this stand-in).
    Public Const NET_EHOME_NOERROR As Integer = 0
    Public Const NET_EHOME_PARAMETER_ERROR As Integer = 17
    Public Const NET_EHOME_NOINIT As Integer = 3
    Public Const NET_EHOME_NETWORK_FAIL_CONNECT As Integer = 7
    Public Const NET_EHOME_NETWORK_RECV_TIMEOUT As Integer = 10
    Public Const NET_EHOME_BIND_ERROR As Integer = 72
    Public Const NET_EHOME_USERNOTEXIST As Integer = 47

    Public Delegate Function DEVICE_REGISTER_CB(ByVal iUserID As Integer, ByVal dwDataType As Integer, ByVal pOutBuffer As IntPtr, ByVal dwOutLen As UInteger,
                                                ByVal pInBuffer As IntPtr, ByVal dwInLen As UInteger, ByVal pUser As IntPtr) As Boolean

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_CMS_LISTEN_PARAM
        Public struAddress As HCEHomePublic.NET_EHOME_IPADDRESS
        Public fnCB As DEVICE_REGISTER_CB
        Public pUserData As IntPtr
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_PTXML_PARAM
        Public pRequestUrl As IntPtr
        Public dwRequestUrlLen As UInteger
        Public pInBuffer As IntPtr
        Public dwInSize As UInteger
        Public pOutBuffer As IntPtr
        Public dwOutSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_SERVER_INFO_V50
        Public dwSize As UInteger
        Public dwKeepAliveSec As UInteger
        Public dwTimeOutCount As UInteger
        Public struTCPAlarmSever As HCEHomePublic.NET_EHOME_IPADDRESS
        Public struUDPAlarmSever As HCEHomePublic.NET_EHOME_IPADDRESS
        Public dwAlarmServerType As UInteger
        Public struNTPSever As HCEHomePublic.NET_EHOME_IPADDRESS
        Public dwNTPInterval As UInteger
        Public struPictureSever As HCEHomePublic.NET_EHOME_IPADDRESS
        Public dwPicServerType As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byRes As Byte()

        Public Sub Init()
            struTCPAlarmSever.Init()
            struUDPAlarmSever.Init()
            struNTPSever.Init()
            struPictureSever.Init()
            byRes = New Byte(31) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_DEV_REG_INFO
        Public dwSize As UInteger
        Public dwNetUnitType As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public byDeviceID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=24)>
        Public byFirmwareVersion As Byte()
        Public struDevAdd As HCEHomePublic.NET_EHOME_IPADDRESS
        Public byDevType As Byte
        Public byManufacture As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byRes As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)>
        Public sDeviceSerial As Byte()          ' up to 12 characters and a NUL
        Public byReliableTransmission As Byte
        Public byWebSocketTransmission As Byte
        Public bySupportRedirect As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public byDevProtocolVersion As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Public bySessionKey As Byte()
        Public byMarketType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=26)>
        Public byRes1 As Byte()

        Public Sub Init()
            byDeviceID = New Byte(255) {}
            byFirmwareVersion = New Byte(23) {}
            struDevAdd.Init()
            byRes = New Byte(1) {}
            sDeviceSerial = New Byte(12) {}
            byDevProtocolVersion = New Byte(5) {}
            bySessionKey = New Byte(15) {}
            byRes1 = New Byte(25) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_DEV_REG_INFO_V12
        Public struRegInfo As NET_EHOME_DEV_REG_INFO
        Public struRegAddr As HCEHomePublic.NET_EHOME_IPADDRESS
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public sDevName As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public byRes As Byte()

        Public Sub Init()
            struRegInfo.Init()
            struRegAddr.Init()
            sDevName = New Byte(63) {}
            byRes = New Byte(127) {}
        End Sub
    End Structure

    Public Shared Function NET_ECMS_Init() As Boolean
        Return EHomeCmsServer.Init()
    End Function

    Public Shared Sub NET_ECMS_Fini()
        EHomeCmsServer.Fini()
    End Sub

    ''' <summary>
    ''' No log is written and the arguments are ignored; the call just returns True. The SDK writes
    ''' its log files to strLogDir.
    ''' </summary>
    Public Shared Function NET_ECMS_SetLogToFile(ByVal iLogLevel As Integer, ByVal strLogDir As String, ByVal bAutoDel As Boolean) As Boolean
        Return True
    End Function

    Public Shared Function NET_ECMS_GetLastError() As Integer
        Return EHomeCmsServer.LastError
    End Function

    ''' <summary>
    ''' The build version is a fixed value. The SDK reports the version of the library actually
    ''' loaded.
    ''' </summary>
    Public Shared Function NET_ECMS_GetBuildVersion() As UInteger
        Return &H5000000UI
    End Function

    ''' <summary>
    ''' The local setting, such as access security or send timeouts, is ignored and True is
    ''' returned. The SDK applies it to its registration listener.
    ''' </summary>
    Public Shared Function NET_ECMS_SetSDKLocalCfg(ByVal enumType As HCEHomePublic.NET_EHOME_LOCAL_CFG_TYPE, ByVal lpInBuff As IntPtr) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' No key is stored and True is returned. The SDK keeps the session key for that device.
    ''' </summary>
    Public Shared Function NET_ECMS_SetDeviceSessionKey(ByRef pDeviceKey As HCEHomePublic.NET_EHOME_DEV_SESSIONKEY) As Boolean
        Return True
    End Function

    ''' <summary>Listens for devices on struAddress; returns a listen handle, or -1.</summary>
    Public Shared Function NET_ECMS_StartListen(ByRef lpCMSListenPara As NET_EHOME_CMS_LISTEN_PARAM) As Integer
        Return EHomeCmsServer.StartListen(lpCMSListenPara)
    End Function

    Public Shared Function NET_ECMS_StopListen(ByVal iHandle As Integer) As Boolean
        Return EHomeCmsServer.StopListen(iHandle)
    End Function

    Public Shared Function NET_ECMS_GetPTXMLConfig(ByVal iUserID As Integer, ByVal lpPTXMLParam As IntPtr) As Boolean
        Return EHomeCmsServer.PassThrough(iUserID, "GET", lpPTXMLParam)
    End Function

    Public Shared Function NET_ECMS_PutPTXMLConfig(ByVal iUserID As Integer, ByVal lpPTXMLParam As IntPtr) As Boolean
        Return EHomeCmsServer.PassThrough(iUserID, "PUT", lpPTXMLParam)
    End Function

    Public Shared Function NET_ECMS_PostPTXMLConfig(ByVal iUserID As Integer, ByVal lpPTXMLParam As IntPtr) As Boolean
        Return EHomeCmsServer.PassThrough(iUserID, "POST", lpPTXMLParam)
    End Function

    Public Shared Function NET_ECMS_DeletePTXMLConfig(ByVal iUserID As Integer, ByVal lpPTXMLParam As IntPtr) As Boolean
        Return EHomeCmsServer.PassThrough(iUserID, "DELETE", lpPTXMLParam)
    End Function

End Class
