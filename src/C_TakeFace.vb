' Captures a face picture from a device through the SDK's remote-config channel and saves it as a
' JPEG file. TakeFace stops any earlier capture session, marshals a capture condition into
' unmanaged memory and starts a new session. The session reports back through
' ProcessGetFacePicCallback, with the form's window handle as user data. The callback logs status
' changes, posts window message 1003 to that handle when the session ends in any way, and writes
' picture data to tmpPicPath plus ".jpg". tmpPicPath and IP should be set before TakeFace is
' called, since the callback reads them.
Imports System.IO
Imports Newtonsoft.Json

Public Class C_TakeFace
    Inherits Form
    ''' <summary>
    ''' Base file path without extension; the callback appends ".jpg", so "face01" becomes
    ''' face01.jpg, replaced on each capture.
    ''' </summary>
    Public tmpPicPath As String
    Public m_lServerID As Integer = 0
    Public m_dwGatawayNum As Integer = 0

    ''' <summary>
    ''' -1 means no capture session is open; TakeFace checks it to stop the previous session first.
    ''' </summary>
    Private m_lGetFacePicHandle As Integer = (-1)
    ''' <summary>
    ''' Held in a field so the delegate stays referenced, and is not garbage-collected, while native
    ''' code still holds its pointer.
    ''' </summary>
    Private g_fGetFacePicCallback As CHCNetSDK.RemoteConfigCallback = Nothing 'remot configuration state callback function
    Dim Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub
    Public MachID As Double
    Public IP As String

    Public Sub TakeFace()
        ' Closes a session left open by an earlier call. The handle is reset only when the stop
        ' succeeds; either way it is overwritten by the new start below.
        If -1 <> m_lGetFacePicHandle Then
            If CHCNetSDK.NET_DVR_StopRemoteConfig(m_lGetFacePicHandle) Then
                m_lGetFacePicHandle = -1
            End If
        End If
        Dim struGetFaceParamCond As New CHCNetSDK.NET_DVR_CAPTURE_FACE_COND ' initial paramter stuct
        ' dwSize carries the marshalled byte size of the condition, the same number later passed
        ' as the buffer length to StartRemoteConfig.
        struGetFaceParamCond.dwSize = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(struGetFaceParamCond))

        ' remotely get the face parameters
        Dim dwSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(struGetFaceParamCond)
        Dim ptrPicParamCond As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(dwSize)
        System.Runtime.InteropServices.Marshal.StructureToPtr(struGetFaceParamCond, ptrPicParamCond, False)
        g_fGetFacePicCallback = AddressOf ProcessGetFacePicCallback
        ' m_lServerID selects the device session. The form's window handle goes in as user data,
        ' which the callback receives as pUserData and posts its end message to. A return of -1
        ' means the session did not start.
        m_lGetFacePicHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lServerID, CHCNetSDK.NET_DVR_CAPTURE_FACE_INFO, ptrPicParamCond, dwSize, g_fGetFacePicCallback, Me.Handle)
        If -1 = m_lGetFacePicHandle Then
            Main.WriteText_To_Listbox(IP & "-->C_TakeFace|TakeFace:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & " OPERATION_FAIL_T")
        Else
            Main.WriteText_To_Listbox(IP & "-->C_TakeFace|TakeFace:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & " OPERATION_SUCC_T")
        End If
        ' The condition block is released as soon as the start call returns, whether the start
        ' succeeded or not.
        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrPicParamCond)
    End Sub

    Private Sub ProcessGetFacePicCallback(dwType As UInteger, lpBuffer As IntPtr, dwBufLen As UInteger, pUserData As IntPtr)
        ' Without a window handle there is nowhere to post the end message, so the callback is
        ' ignored.
        If pUserData = 0 Then
            Return
        End If
        Select Case dwType
            Case CHCNetSDK.NET_SDK_CALLBACK_TYPE_STATUS 'get the configurationstate
                ' The status is the first four bytes at lpBuffer, read as a signed Int32 and
                ' reinterpreted as unsigned.
                Dim dwStatus As UInteger = CUInt(System.Runtime.InteropServices.Marshal.ReadInt32(lpBuffer))
                If CHCNetSDK.NET_SDK_CALLBACK_STATUS_PROCESSING = dwStatus Then 'processing
                    Main.WriteText_To_Listbox(IP & "-->C_TakeFace|ProcessGetFacePicCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & " GetFacePicture Processing")
                ElseIf CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED = dwStatus Then
                    ' Every status other than processing, including unrecognised ones, posts
                    ' message 1003 to the form; processing only logs.
                    Main.WriteText_To_Listbox(IP & "-->C_TakeFace|ProcessGetFacePicCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & " GetFacePicture Failed")
                    CHCNetSDK.PostMessage(pUserData, 1003, 0, 0) 'end
                ElseIf CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS = dwStatus Then 'success
                    Main.WriteText_To_Listbox(IP & "-->C_TakeFace|ProcessGetFacePicCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & " GetFacePicture Success")
                    CHCNetSDK.PostMessage(pUserData, 1003, 0, 0)
                ElseIf CHCNetSDK.NET_SDK_CALLBACK_STATUS_EXCEPTION = dwStatus Then
                    Main.WriteText_To_Listbox(IP & "-->C_TakeFace|ProcessGetFacePicCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & " GetFaceParam Exception")
                    'stop
                    CHCNetSDK.PostMessage(pUserData, 1003, 0, 0)
                Else
                    Main.WriteText_To_Listbox(IP & "-->C_TakeFace|ProcessGetFacePicCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & " Unknown Status")
                    CHCNetSDK.PostMessage(pUserData, 1003, 0, 0)
                End If
            Case CHCNetSDK.NET_SDK_CALLBACK_TYPE_DATA
                ' If the marshalled object is not the expected structure, a default one is used;
                ' its dwFacePicSize is zero, so no file is written.
                Dim struFacePicCfg As Object = System.Runtime.InteropServices.Marshal.PtrToStructure(lpBuffer, GetType(CHCNetSDK.NET_DVR_CAPTURE_FACE_CFG))

                Dim struPicCfg As CHCNetSDK.NET_DVR_CAPTURE_FACE_CFG = If(TypeOf struFacePicCfg Is CHCNetSDK.NET_DVR_CAPTURE_FACE_CFG, CType(struFacePicCfg, CHCNetSDK.NET_DVR_CAPTURE_FACE_CFG), New CHCNetSDK.NET_DVR_CAPTURE_FACE_CFG)

                If struPicCfg.dwFacePicSize <> 0 Then 'pic data
                    ' FileMode.Create replaces any existing file at this path, so each capture
                    ' overwrites the last one.
                    Dim fs As New FileStream(tmpPicPath & ".jpg", FileMode.Create)
                    Dim ByteLen As Integer = CInt(struPicCfg.dwFacePicSize)
                    Dim ByteArray As Byte() = New Byte(ByteLen - 1) {}
                    ' Copies exactly dwFacePicSize bytes from the native picture buffer; for a
                    ' size of 20480 the array spans indexes 0 to 20479.
                    System.Runtime.InteropServices.Marshal.Copy(struPicCfg.pFacePicBuffer, ByteArray, 0, ByteLen)
                    fs.Write(ByteArray, 0, ByteLen)
                    fs.Close()
                End If
        End Select
    End Sub
End Class
