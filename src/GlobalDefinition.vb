Imports System.Runtime.InteropServices

Public Class GlobalDefinition
    ''' <summary>
    ''' One registered device as C_ServiceHK.EHOME_REGISTER records it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LOCAL_DEVICE_INFO
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public byDeviceID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=13)>
        Public sDeviceSerial As Byte()
        Public iLoginID As Integer
        Public dwVersion As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byEhomeKey As Byte()

        ''' <summary>
        ''' Call this before the structure goes to native code, because the three arrays start as
        ''' Nothing and each must have exactly its SizeConst length.
        ''' </summary>
        Public Sub Init()
            ' New Byte(255) {} has 256 elements, since Visual Basic takes the upper bound; 12 and
            ' 31 below likewise give 13 and 32.
            byDeviceID = New Byte(255) {}
            sDeviceSerial = New Byte(12) {}
            byEhomeKey = New Byte(31) {}
        End Sub
    End Structure
End Class
