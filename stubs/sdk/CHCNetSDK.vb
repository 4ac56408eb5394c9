' Stands in for the vendor's HCNetSDK wrapper (CHCNetSDK): a LAN SDK that reaches no device, plus a managed PostMessage.
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Windows.Forms

Partial Public Class CHCNetSDK

#Region "Constants"
    ' Error codes (NET_DVR_GetLastError).
    Public Const NET_DVR_NOERROR As UInteger = 0
    Public Const NET_DVR_PASSWORD_ERROR As UInteger = 1
    Public Const NET_DVR_NOINIT As UInteger = 3
    Public Const NET_DVR_NETWORK_FAIL_CONNECT As UInteger = 7
    Public Const NET_DVR_PARAMETER_ERROR As UInteger = 17
    Public Const NET_DVR_USER_LOCKED As UInteger = 153

    Public Const NET_SDK_CALLBACK_TYPE_STATUS As Integer = 0
    Public Const NET_SDK_CALLBACK_TYPE_PROGRESS As Integer = 1
    Public Const NET_SDK_CALLBACK_TYPE_DATA As Integer = 2

    Public Const NET_SDK_CALLBACK_STATUS_SUCCESS As Integer = 1000
    Public Const NET_SDK_CALLBACK_STATUS_PROCESSING As Integer = 1001
    Public Const NET_SDK_CALLBACK_STATUS_FAILED As Integer = 1002
    Public Const NET_SDK_CALLBACK_STATUS_EXCEPTION As Integer = 1003

    Public Const NET_SDK_GET_NEXT_STATUS_SUCCESS As Integer = 1000
    Public Const NET_SDK_GET_NEXT_STATUS_NEED_WAIT As Integer = 1001
    Public Const NET_SDK_GET_NEXT_STATUS_FINISH As Integer = 1002
    Public Const NET_SDK_GET_NEXT_STATUS_FAILED As Integer = 1003

    Public Const ENUM_ACS_SEND_DATA As Integer = 3
    Public Const ENUM_ACS_INTELLIGENT_IDENTITY_DATA As Integer = 9

    Public Const NET_DVR_GET_TIMECFG As UInteger = 118
    Public Const NET_DVR_SET_TIMECFG As UInteger = 119
    Public Const NET_DVR_CLEAR_ACS_PARAM As UInteger = 2118
    Public Const NET_DVR_GET_CARD_CFG_V50 As UInteger = 2178
    Public Const NET_DVR_SET_CARD_CFG_V50 As UInteger = 2179
    Public Const NET_DVR_GET_FINGERPRINT_CFG_V50 As UInteger = 2183
    Public Const NET_DVR_SET_FINGERPRINT_CFG_V50 As UInteger = 2184
    Public Const NET_DVR_GET_FACE_PARAM_CFG As UInteger = 2507
    Public Const NET_DVR_SET_FACE_PARAM_CFG As UInteger = 2508
    Public Const NET_DVR_DEL_FACE_PARAM_CFG As UInteger = 2509
    Public Const NET_DVR_CAPTURE_FACE_INFO As UInteger = 2510
    Public Const NET_DVR_GET_ACS_EVENT As UInteger = 2514
    Public Const NET_DVR_DEL_FINGERPRINT_CFG_V50 As UInteger = 2517

    Public Const MAX_CARD_READER_NUM_512 As Integer = 512
    Public Const MAX_DOOR_NUM_256 As Integer = 256
    Public Const MAX_GROUP_NUM_128 As Integer = 128
    Public Const ACS_CARD_NO_LEN As Integer = 32

    Public Const MAJOR_ALARM As Integer = &H1
    Public Const MAJOR_EXCEPTION As Integer = &H2
    Public Const MAJOR_OPERATION As Integer = &H3
    Public Const MAJOR_EVENT As Integer = &H5
#End Region

#Region "Delegates"
    Public Delegate Sub RemoteConfigCallback(ByVal dwType As UInteger, ByVal lpBuffer As IntPtr, ByVal dwBufLen As UInteger, ByVal pUserData As IntPtr)
    Public Delegate Sub LoginResultCallBack(ByVal lUserID As Integer, ByVal dwResult As UInteger, ByRef lpDeviceInfo As NET_DVR_DEVICEINFO_V30, ByVal pUser As IntPtr)
#End Region

#Region "Functions: no device is ever reachable"
    Private Shared _lastError As UInteger = NET_DVR_NOERROR
    Private Shared _initialised As Boolean

    Private Shared Function Fail(ByVal code As UInteger) As Boolean
        _lastError = code
        Return False
    End Function

    Private Shared Function FailedCall() As Boolean
        Return Fail(If(_initialised, NET_DVR_NETWORK_FAIL_CONNECT, NET_DVR_NOINIT))
    End Function

    Public Shared Function NET_DVR_Init() As Boolean
        _initialised = True
        _lastError = NET_DVR_NOERROR
        Return True
    End Function

    Public Shared Function NET_DVR_Cleanup() As Boolean
        _initialised = False
        Return True
    End Function

    ''' <summary>
    ''' Both arguments and bAutoDel are ignored here and no log is written, whereas the vendor SDK
    ''' writes its log files into strLogDir at the given level.
    ''' </summary>
    Public Shared Function NET_DVR_SetLogToFile(ByVal nLogLevel As Integer, ByVal strLogDir As String, ByVal bAutoDel As Boolean) As Boolean
        Return True
    End Function

    Public Shared Function NET_DVR_GetLastError() As UInteger
        Return _lastError
    End Function

    ''' <summary>No device is reachable: always -1, with NET_DVR_NETWORK_FAIL_CONNECT (7).</summary>
    Public Shared Function NET_DVR_Login_V40(ByRef pLoginInfo As NET_DVR_USER_LOGIN_INFO, ByRef lpDeviceInfo As NET_DVR_DEVICEINFO_V40) As Integer
        FailedCall()
        Return -1
    End Function

    Public Shared Function NET_DVR_Logout_V30(ByVal lUserID As Integer) As Boolean
        Return Fail(NET_DVR_PARAMETER_ERROR)
    End Function

    Public Shared Function NET_DVR_GetDVRConfig(ByVal lUserID As Integer, ByVal dwCommand As UInteger, ByVal lChannel As Integer, ByVal lpOutBuffer As IntPtr,
                                                ByVal dwOutBufferSize As UInteger, ByRef lpBytesReturned As UInteger) As Boolean
        lpBytesReturned = 0
        Return FailedCall()
    End Function

    Public Shared Function NET_DVR_SetDVRConfig(ByVal lUserID As Integer, ByVal dwCommand As UInteger, ByVal lChannel As Integer, ByVal lpInBuffer As IntPtr,
                                                ByVal dwInBufferSize As UInteger) As Boolean
        Return FailedCall()
    End Function

    Public Shared Function NET_DVR_StartRemoteConfig(ByVal lUserID As Integer, ByVal dwCommand As UInteger, ByVal lpInBuffer As IntPtr, ByVal dwInBufferLen As Integer,
                                                     ByVal cbStateCallback As RemoteConfigCallback, ByVal pUserData As IntPtr) As Integer
        FailedCall()
        Return -1
    End Function

    Public Shared Function NET_DVR_SendRemoteConfig(ByVal lHandle As Integer, ByVal dwDataType As UInteger, ByVal pSendBuf As IntPtr, ByVal dwBufSize As UInteger) As Boolean
        Return FailedCall()
    End Function

    Public Shared Function NET_DVR_StopRemoteConfig(ByVal lHandle As Integer) As Boolean
        Return FailedCall()
    End Function

    Public Shared Function NET_DVR_GetNextRemoteConfig(ByVal lHandle As Integer, ByRef lpOutBuff As NET_DVR_ACS_EVENT_CFG, ByVal dwOutBuffSize As Integer) As Integer
        FailedCall()
        Return NET_SDK_GET_NEXT_STATUS_FAILED
    End Function

    Public Shared Function NET_DVR_RemoteControl(ByVal lUserID As Integer, ByVal dwCommand As UInteger, ByVal lpInBuffer As IntPtr, ByVal dwInBufferSize As UInteger) As Boolean
        Return FailedCall()
    End Function

    Public Shared Function NET_DVR_STDXMLConfig(ByVal lUserID As Integer, ByVal lpInputParam As IntPtr, ByVal lpOutputParam As IntPtr) As Boolean
        Return FailedCall()
    End Function

    Public Shared Function NET_DVR_CaptureJPEGPicture(ByVal lUserID As Integer, ByVal lChannel As Integer, ByRef lpJpegPara As NET_DVR_JPEGPARA, ByVal sPicFileName As IntPtr) As Boolean
        Return FailedCall()
    End Function
#End Region

#Region "PostMessage (managed; there is no user32 here)"
    Private Shared ReadOnly WndProcMethod As MethodInfo =
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Type() {GetType(Message).MakeByRefType()}, Nothing)

    ''' <summary>Queues the message to the Control whose Handle is hWnd, on its UI thread; its WndProc (and so DefWndProc) sees it.
    ''' Returns 1 if queued, 0 if hWnd is no live Control of this process.</summary>
    Public Shared Function PostMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        Dim target As Control = Nothing
        Try
            target = Control.FromHandle(hWnd)
        Catch
        End Try
        ' Only a WinForms Control of this process can be reached, whereas the user32 PostMessage
        ' also posts to native windows and to windows of other processes.
        If target Is Nothing OrElse target.IsDisposed OrElse Not target.IsHandleCreated Then Return 0
        Dim m As Message = Message.Create(hWnd, Msg, wParam, lParam)
        Try
            ' The message reaches WndProc through BeginInvoke, not through the thread's message
            ' queue, so unlike a user32 post it is never seen by filters added with
            ' Application.AddMessageFilter.
            target.BeginInvoke(New Action(Sub() DeliverMessage(target, m)))
            Return 1
        Catch
            Return 0
        End Try
    End Function

    Private Shared Sub DeliverMessage(ByVal target As Control, ByVal m As Message)
        If target.IsDisposed Then Return
        Try
            WndProcMethod.Invoke(target, New Object() {m})
        Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()   ' as if WndProc had been called directly
        End Try
    End Sub
#End Region

End Class
