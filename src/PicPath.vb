Imports System.Runtime.InteropServices

''' <summary>
''' The path the storage callback hands back to the SDK for a saved picture.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure PicPath
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
    Public Path As Byte()

    Public Sub Init()
        Path = New Byte(255) {}
    End Sub
End Structure
