' Stands in for the vendor's EHome SDK wrapper (HCEHomePublic): shared EHome types, no native library.
Imports System.Runtime.InteropServices

Public Class HCEHomePublic

    Public Enum NET_EHOME_LOCAL_CFG_TYPE
        UNDEFINE = -1
        ACTIVE_ACCESS_SECURITY = 0
        AMS_ADDRESS = 1
        SEND_PARAM = 2
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_IPADDRESS
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public szIP As Char()
        Public wPort As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byRes As Byte()

        Public Sub Init()
            szIP = New Char(127) {}
            byRes = New Byte(1) {}
        End Sub

        ''' <summary>The IP text (up to the first NUL); "" when unset.</summary>
        Public Function IPString() As String
            If szIP Is Nothing Then Return ""
            Return New String(szIP).Split(ChrW(0))(0).Trim()
        End Function

        ''' <summary>The port as the unsigned number it stands for.</summary>
        Public Function PortNumber() As Integer
            Return CInt(wPort) And &HFFFF
        End Function
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_AMS_ADDRESS
        Public dwSize As Integer
        Public byEnable As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public byRes1 As Byte()
        Public struAddress As NET_EHOME_IPADDRESS
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byRes2 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_LOCAL_ACCESS_SECURITY
        Public dwSize As UInteger
        Public byAccessSecurity As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=127)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_SEND_PARAM
        Public dwSize As Integer
        Public dwRecvTimeOut As UInteger
        Public bySendTimes As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=127)>
        Public byRes2 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_EHOME_DEV_SESSIONKEY
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public sDeviceID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Public sSessionKey As Byte()

        Public Sub Init()
            sDeviceID = New Byte(255) {}
            sSessionKey = New Byte(15) {}
        End Sub
    End Structure

End Class
