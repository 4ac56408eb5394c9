' Stands in for the vendor's EHome SDK wrapper (HCEHomeSS): picture storage server over loopback TCP.
Imports System.Runtime.InteropServices

Public Class HCEHomeSS

    Public Enum NET_EHOME_SS_INIT_CFG_TYPE
        NET_EHOME_SS_INIT_CFG_SDK_PATH = 1
        NET_EHOME_SS_INIT_CFG_CLOUD_TIME_DIFF = 2
        NET_EHOME_SS_INIT_CFG_PUBLIC_IP_PORT = 3
    End Enum

    ''' <summary>pFileName: ANSI, NUL-terminated. pFilepath: a zeroed, writable 512-byte buffer.</summary>
    Public Delegate Function EHomeSSStorageCallBack(ByVal iHandle As Integer, ByVal pFileName As IntPtr, ByVal pFileBuf As IntPtr, ByVal dwFileLen As Integer,
                                                    ByVal pFilepath As IntPtr, ByVal pUser As IntPtr) As Boolean

    ''' <summary>Declared for completeness; this stand-in never calls it.</summary>
    Public Delegate Function EHomeSSMsgCallBack(ByVal iHandle As Integer, ByVal enumType As Integer, ByVal pOutBuffer As IntPtr, ByVal dwOutLen As UInteger,
                                                ByVal pInBuffer As IntPtr, ByVal dwInLen As UInteger, ByVal pUser As IntPtr) As Boolean

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure NET_EHOME_SS_LISTEN_HTTPS_PARAM
        Public byHttps As Byte
        Public byVerifyMode As Byte
        Public byCertificateFileType As Byte
        Public byPrivateKeyFileType As Byte
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szUserCertificateFile As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szUserPrivateKeyFile As String
        Public dwSSLVersion As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=360)>
        Public byRes3 As Byte()

        Public Sub Init()
            szUserCertificateFile = ""
            szUserPrivateKeyFile = ""
            byRes3 = New Byte(359) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure NET_EHOME_SS_LISTEN_PARAM
        Public struAddress As HCEHomePublic.NET_EHOME_IPADDRESS
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public szKMS_UserName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public szKMS_Password As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public szAccessKey As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public szSecretKey As String
        Public bySecurityMode As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public byRes1 As Byte()
        Public fnSStorageCb As EHomeSSStorageCallBack
        Public pUserData As IntPtr
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public byRes As Byte()

        Public Sub Init()
            struAddress.Init()
            szKMS_UserName = ""
            szKMS_Password = ""
            szAccessKey = ""
            szSecretKey = ""
            byRes1 = New Byte(2) {}
            byRes = New Byte(63) {}
        End Sub
    End Structure

    Public Shared Function NET_ESS_Init() As Boolean
        Return True
    End Function

    Public Shared Function NET_ESS_Fini() As Boolean
        EHomeStorageServer.StopAll()
        Return True
    End Function

    Public Shared Function NET_ESS_SetLogToFile(ByVal iLogLevel As Integer, ByVal strLogDir As String, ByVal bAutoDel As Boolean) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Every HTTPS setting is ignored and True is returned, so uploads are never served over TLS
    ''' here. The SDK applies these settings to its storage listener.
    ''' </summary>
    Public Shared Function NET_ESS_SetListenHttpsParam(ByRef pSSHttpsParam As NET_EHOME_SS_LISTEN_HTTPS_PARAM) As Boolean
        Return True
    End Function

    Public Shared Function NET_ESS_SetSDKInitCfg(ByVal enumType As NET_EHOME_SS_INIT_CFG_TYPE, ByVal lpInBuff As IntPtr) As Boolean
        Return True
    End Function

    ''' <summary>Listens for picture uploads on struAddress; returns a listen handle, or -1.</summary>
    Public Shared Function NET_ESS_StartListen(ByRef pSSListenParam As NET_EHOME_SS_LISTEN_PARAM) As Integer
        ' Only struAddress, fnSStorageCb and pUserData are used here. The KMS and access-key
        ' fields and bySecurityMode have no effect, unlike in the SDK.
        Return EHomeStorageServer.StartListen(pSSListenParam)
    End Function

    Public Shared Function NET_ESS_StopListen(ByVal lListenHandle As Integer) As Boolean
        Return EHomeStorageServer.StopListen(lListenHandle)
    End Function

End Class
