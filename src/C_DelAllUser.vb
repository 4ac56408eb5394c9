' Asks the device session m_lUserID to clear its access-control parameters with one
' NET_DVR_RemoteControl call of type NET_DVR_CLEAR_ACS_PARAM, passing a NET_DVR_ACS_PARAM_TYPE
' copied into unmanaged memory. It logs the outcome with IP and time to Main's list box. The
' caller sets m_lUserID (default -1) and IP before Delete_UserAll.
Imports System.Runtime.InteropServices

Public Class C_DelAllUser
    Public m_lUserID As Integer = -1
    Public MachID As Double
    Public IP As String
    Private Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub
    Public Sub Delete_UserAll()
        Dim Param As CHCNetSDK.NET_DVR_ACS_PARAM_TYPE = New CHCNetSDK.NET_DVR_ACS_PARAM_TYPE()
        Param.dwSize = CType(Marshal.SizeOf(Param), UInteger)
        Param.dwParamType = &H1000
        Dim dwInBufferSize As UInteger = CType(Marshal.SizeOf(Param), UInteger)
        Dim InBuffer As IntPtr = Marshal.AllocHGlobal(CInt(dwInBufferSize))
        Marshal.StructureToPtr(Param, InBuffer, False)

        If (Not CHCNetSDK.NET_DVR_RemoteControl(m_lUserID, CHCNetSDK.NET_DVR_CLEAR_ACS_PARAM, InBuffer, dwInBufferSize)) Then
            ' The error code is read straight after the failing call.
            Dim str As String = String.Format("NET_DVR_CLEAR_ACS_PARAM FAIL, ERROR CODE {0}", CHCNetSDK.NET_DVR_GetLastError())
            Main.WriteText_To_Listbox(IP & "-->C_DelAllUser|Delete_UserAll:" & Format(Now, "dd-MMM-yyy HH:mm ") & str)
        Else
            Main.WriteText_To_Listbox(IP & "-->C_DelAllUser|Delete_UserAll:" & Format(Now, "dd-MMM-yyy HH:mm ") & "NET_DVR_CLEAR_ACS_PARAM SUCC")
        End If
        Marshal.FreeHGlobal(InBuffer)
    End Sub
End Class
