' Reads and sets the clock of the device logged in as m_loginID through CHCNetSDK, marshalling a
' NET_DVR_TIME through an unmanaged buffer and logging each outcome to Main's list box. get_Time
' and set_Time are independent of each other; m_loginID and IP have to be set before either is
' called.
Imports System.Runtime.InteropServices

Public Class C_setTime
    Public m_loginID As Integer = 0
    Public iDevIndex As Integer = 0 '当前摄像头的下标
    Dim Main As Mainserver
    Public IP As String
    Sub New(xMain As Mainserver)
        Main = xMain
    End Sub
    ''' <summary>
    ''' Returns the device time as year:month:day:hour:minute:second with no zero padding, so 9
    ''' minutes reads as "9". On failure the function name is never assigned and the result is
    ''' Nothing. The struct is read back before bRet is checked but only used on success.
    ''' </summary>
    Public Function get_Time() As String
        Dim struTime As New CHCNetSDK.NET_DVR_TIME
        Dim dwReturnLen As UInteger = 0
        Dim ptrTime As IntPtr
        Dim dwSize As Integer = Marshal.SizeOf(struTime)

        ptrTime = Marshal.AllocHGlobal(dwSize)
        Marshal.StructureToPtr(struTime, ptrTime, True)
        Dim bRet As Boolean = CHCNetSDK.NET_DVR_GetDVRConfig(m_loginID, CHCNetSDK.NET_DVR_GET_TIMECFG, 0, ptrTime, CUInt(dwSize), dwReturnLen)

        struTime = CType(Marshal.PtrToStructure(ptrTime, GetType(CHCNetSDK.NET_DVR_TIME)), CHCNetSDK.NET_DVR_TIME)
        If bRet = True Then
            Main.WriteText_To_Listbox(IP + "-->C_setTime|get_Time:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "OPERATION_SUCC_T")
            get_Time = struTime.dwYear.ToString & ":" & struTime.dwMonth.ToString & ":" & struTime.dwDay.ToString & ":" & struTime.dwHour.ToString & ":" & struTime.dwMinute.ToString & ":" & struTime.dwSecond.ToString
        Else
            Main.WriteText_To_Listbox(IP + "-->C_setTime|get_Time:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "OPERATION_FAIL_T")
        End If
        Marshal.FreeHGlobal(ptrTime)
    End Function

    ''' <summary>
    ''' Copies the local clock's year through second into the struct and writes it to the device;
    ''' the outcome is only logged, never returned.
    ''' </summary>
    Public Sub set_Time()
        Dim struTime As New CHCNetSDK.NET_DVR_TIME
        struTime.dwYear = Now.Year
        struTime.dwMonth = Now.Month
        struTime.dwDay = Now.Day
        struTime.dwHour = Now.Hour
        struTime.dwMinute = Now.Minute
        struTime.dwSecond = Now.Second
        Dim dwSize As Integer = Marshal.SizeOf(struTime)
        Dim ptrTime As IntPtr
        ptrTime = Marshal.AllocHGlobal(dwSize)
        Marshal.StructureToPtr(struTime, ptrTime, True)
        Dim bRet As Boolean = CHCNetSDK.NET_DVR_SetDVRConfig(m_loginID, CHCNetSDK.NET_DVR_SET_TIMECFG, 0, ptrTime, CUInt(dwSize))

        If bRet = True Then
            Main.WriteText_To_Listbox(IP + "-->C_setTime|set_Time:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "OPERATION_SUCC_T")
        Else
            Main.WriteText_To_Listbox(IP + "-->C_setTime|set_Time:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "OPERATION_FAIL_T")
        End If
        Marshal.FreeHGlobal(ptrTime)
    End Sub
End Class
