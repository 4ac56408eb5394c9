' Stands in for the vendor's HCNetSDK wrapper (CHCNetSDK): the structures the program fills and reads; layouts are this stand-in's own.
Imports System.Runtime.InteropServices

Partial Public Class CHCNetSDK

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_TIME
        Public dwYear As UInteger
        Public dwMonth As UInteger
        Public dwDay As UInteger
        Public dwHour As UInteger
        Public dwMinute As UInteger
        Public dwSecond As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_TIME_EX
        Public wYear As UShort
        Public byMonth As Byte
        Public byDay As Byte
        Public byHour As Byte
        Public byMinute As Byte
        Public bySecond As Byte
        Public byRes As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_VALID_PERIOD_CFG
        Public byEnable As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public byRes1 As Byte()
        Public struBeginTime As NET_DVR_TIME_EX
        Public struEndTime As NET_DVR_TIME_EX
        Public byTimeType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=31)>
        Public byRes2 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_CARD_CFG_V50
        Public dwSize As UInteger
        Public dwModifyParamType As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        Public byCardValid As Byte
        Public byCardType As Byte
        Public byLeaderCard As Byte
        Public byRes1 As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public byDoorRight As Byte()
        Public struValid As NET_DVR_VALID_PERIOD_CFG
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public byBelongGroup As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Public byCardPassword As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1024)>
        Public wCardRightPlan As UShort()
        Public dwMaxSwipeTime As UInteger
        Public dwSwipeTime As UInteger
        Public wRoomNumber As UShort
        Public wFloorNumber As Short
        Public dwEmployeeNo As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public byName As Byte()
        Public wDepartmentNo As UShort
        Public wSchedulePlanNo As UShort
        Public bySchedulePlanType As Byte
        Public byRightType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byRes2 As Byte()
        Public dwLockID As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Public byLockCode As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)>
        Public byRoomCode As Byte()
        Public dwCardRight As UInteger
        Public dwPlanTemplate As UInteger
        Public dwCardUserId As UInteger
        Public byCardModelType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=83)>
        Public byRes3 As Byte()

        Public Sub Init()
            byCardNo = New Byte(31) {}
            byDoorRight = New Byte(255) {}
            struValid.byRes1 = New Byte(2) {}
            struValid.byRes2 = New Byte(30) {}
            byBelongGroup = New Byte(127) {}
            byCardPassword = New Byte(7) {}
            wCardRightPlan = New UShort(1023) {}
            byName = New Byte(127) {}
            byRes2 = New Byte(1) {}
            byLockCode = New Byte(7) {}
            byRoomCode = New Byte(7) {}
            byRes3 = New Byte(82) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_CARD_CFG_COND
        Public dwSize As UInteger
        Public dwCardNum As UInteger
        Public byCheckCardNo As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public byRes1 As Byte()
        Public wLocalControllerID As UShort
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byRes2 As Byte()
        Public dwLockID As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public byRes3 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure NET_DVR_ACS_EVENT_COND
        Public dwSize As UInteger
        Public dwMajor As UInteger
        Public dwMinor As UInteger
        Public struStartTime As NET_DVR_TIME
        Public struEndTime As NET_DVR_TIME
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byName As Byte()
        Public byPicEnable As Byte
        Public byTimeType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byRes2 As Byte()
        Public dwBeginSerialNo As UInteger
        Public dwEndSerialNo As UInteger
        Public dwIOTChannelNo As UInteger
        Public wInductiveEventType As UShort
        Public bySearchType As Byte
        Public byRes1 As Byte
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public szMonitorID As String
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byEmployeeNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=140)>
        Public byRes As Byte()

        Public Sub Init()
            byCardNo = New Byte(31) {}
            byName = New Byte(31) {}
            byRes2 = New Byte(1) {}
            szMonitorID = ""
            byEmployeeNo = New Byte(31) {}
            byRes = New Byte(139) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_ACS_EVENT_DETAIL
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        Public byCardType As Byte
        Public byWhiteListNo As Byte
        Public byReportChannel As Byte
        Public byCardReaderKind As Byte
        Public dwCardReaderNo As UInteger
        Public dwDoorNo As UInteger
        Public dwVerifyNo As UInteger
        Public dwAlarmInNo As UInteger
        Public dwAlarmOutNo As UInteger
        Public dwCaseSensorNo As UInteger
        Public dwRs485No As UInteger
        Public dwMultiCardGroupNo As UInteger
        Public wAccessChannel As UShort
        Public byDeviceNo As Byte
        Public byDistractControlNo As Byte
        Public dwEmployeeNo As UInteger
        Public wLocalControllerID As UShort
        Public byInternetAccess As Byte
        Public byType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public byMACAddr As Byte()
        Public bySwipeCardType As Byte
        Public byMask As Byte
        Public dwSerialNo As UInteger
        Public byChannelControllerID As Byte
        Public byChannelControllerLampID As Byte
        Public byChannelControllerIRAdaptorID As Byte
        Public byChannelControllerIREmitterID As Byte
        Public byHelmet As Byte
        Public byAttendanceStatus As Byte
        Public byStatusValue As Byte
        Public byRes2 As Byte
        Public fCurrTemperature As Single
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public byRes As Byte()

        Public Sub Init()
            byCardNo = New Byte(31) {}
            byMACAddr = New Byte(5) {}
            byRes = New Byte(63) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_ACS_EVENT_CFG
        Public dwSize As UInteger
        Public dwMajor As UInteger
        Public dwMinor As UInteger
        Public struTime As NET_DVR_TIME
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Public sNetUser As Byte()
        Public struAcsEventInfo As NET_DVR_ACS_EVENT_DETAIL
        Public dwPicDataLen As UInteger
        Public pPicData As IntPtr
        Public wInductiveEventType As UShort
        Public byTimeType As Byte
        Public byRes1 As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=60)>
        Public byRes As Byte()

        Public Sub Init()
            sNetUser = New Byte(15) {}
            struAcsEventInfo.Init()
            byRes = New Byte(59) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_ACS_PARAM_TYPE
        Public dwSize As UInteger
        Public dwParamType As UInteger
        Public wLocalControllerID As UShort
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FACE_PARAM_BYCARD
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byEnableCardReader As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byFaceID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=42)>
        Public byRes1 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FACE_PARAM_CTRL_ByCard
        Public dwSize As UInteger
        Public byMode As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public byRes1 As Byte()
        Public struProcessMode As NET_DVR_FACE_PARAM_BYCARD
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public byRes As Byte()

        Public Sub Init()
            byRes1 = New Byte(2) {}
            struProcessMode.byCardNo = New Byte(31) {}
            struProcessMode.byEnableCardReader = New Byte(511) {}
            struProcessMode.byFaceID = New Byte(1) {}
            struProcessMode.byRes1 = New Byte(41) {}
            byRes = New Byte(63) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FACE_PARAM_CFG
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        Public dwFaceLen As UInteger
        Public pFaceBuffer As IntPtr
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byEnableCardReader As Byte()
        Public byFaceID As Byte
        Public byFaceDataType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byRes As Byte()

        Public Sub Init()
            byCardNo = New Byte(31) {}
            byEnableCardReader = New Byte(511) {}
            byRes = New Byte(511) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FACE_PARAM_COND
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byEnableCardReader As Byte()
        Public dwFaceNum As UInteger
        Public byFaceID As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=127)>
        Public byRes As Byte()

        Public Sub Init()
            byCardNo = New Byte(31) {}
            byEnableCardReader = New Byte(511) {}
            byRes = New Byte(126) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FACE_PARAM_STATUS
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byCardReaderRecvStatus As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byErrorMsg As Byte()
        Public dwCardReaderNo As UInteger
        Public byTotalStatus As Byte
        Public byFaceID As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=130)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FAILED_FACE_INFO
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byErrorMsg As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FINGER_PRINT_CFG_V50
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        Public dwFingerPrintLen As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byEnableCardReader As Byte()
        Public byFingerPrintID As Byte
        Public byFingerType As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=30)>
        Public byRes1 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=768)>
        Public byFingerData As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byEmployeeNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public byLeaderFP As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public byRes As Byte()

        Public Sub Init()
            byCardNo = New Byte(31) {}
            byEnableCardReader = New Byte(511) {}
            byRes1 = New Byte(29) {}
            byFingerData = New Byte(767) {}
            byEmployeeNo = New Byte(31) {}
            byLeaderFP = New Byte(255) {}
            byRes = New Byte(127) {}
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FINGER_PRINT_INFO_COND_V50
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byEnableCardReader As Byte()
        Public dwFingerPrintNum As UInteger
        Public byFingerPrintID As Byte
        Public byCallbackMode As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byRes2 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byEmployeeNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public byRes1 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FINGER_PRINT_STATUS_V50
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byCardReaderRecvStatus As Byte()
        Public byFingerPrintID As Byte
        Public byFingerType As Byte
        Public byRecvStatus As Byte
        Public byRes1 As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byErrorMsg As Byte()
        Public dwCardReaderNo As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byEmployeeNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FINGER_PRINT_BYCARD_V50
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byCardNo As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public byEnableCardReader As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)>
        Public byFingerPrintID As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public byRes1 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byEmployeeNo As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FINGER_PRINT_INFO_CTRL_BYCARD_V50
        Public dwSize As UInteger
        Public byMode As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public byRes1 As Byte()
        Public struByCard As NET_DVR_FINGER_PRINT_BYCARD_V50
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_FINGER_PRINT_INFO_STATUS_V50
        Public dwSize As UInteger
        Public dwCardReaderNo As UInteger
        Public byStatus As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=63)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_CAPTURE_FACE_COND
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_CAPTURE_FACE_CFG
        Public dwSize As UInteger
        Public dwFaceTemplate1Size As UInteger
        Public pFaceTemplate1Buffer As IntPtr
        Public dwFaceTemplate2Size As UInteger
        Public pFaceTemplate2Buffer As IntPtr
        Public dwFacePicSize As UInteger
        Public pFacePicBuffer As IntPtr
        Public byFaceQuality1 As Byte
        Public byFaceQuality2 As Byte
        Public byCaptureProgress As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=125)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_JPEGPARA
        Public wPicSize As Short
        Public wPicQuality As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_XML_CONFIG_INPUT
        Public dwSize As UInteger
        Public lpRequestUrl As IntPtr
        Public dwRequestUrlLen As UInteger
        Public lpInBuffer As IntPtr
        Public dwInBufferSize As UInteger
        Public dwRecvTimeOut As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byRes As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_XML_CONFIG_OUTPUT
        Public dwSize As UInteger
        Public lpOutBuffer As IntPtr
        Public dwOutBufferSize As UInteger
        Public dwReturnedXMLSize As UInteger
        Public lpStatusBuffer As IntPtr
        Public dwStatusSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public byRes As Byte()
    End Structure

    ''' <summary>
    ''' After byIPChanNum, the real structure has further channel and support fields. Here they are
    ''' one reserved block.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_DEVICEINFO_V30
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=48)>
        Public sSerialNumber As Byte()
        Public byAlarmInPortNum As Byte
        Public byAlarmOutPortNum As Byte
        Public byDiskNum As Byte
        Public byDVRType As Byte
        Public byChanNum As Byte
        Public byStartChan As Byte
        Public byAudioChanNum As Byte
        Public byIPChanNum As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=24)>
        Public byRes1 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_DEVICEINFO_V40
        Public struDeviceV30 As NET_DVR_DEVICEINFO_V30
        Public bySupportLock As Byte
        Public byRetryLoginTime As Byte
        Public byPasswordLevel As Byte
        Public byProxyType As Byte
        Public dwSurplusLockTime As UInteger
        Public byCharEncodeType As Byte
        Public bySupportDev5 As Byte
        Public bySupport As Byte
        Public byLoginMode As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=252)>
        Public byRes2 As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure NET_DVR_USER_LOGIN_INFO
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=129)>
        Public sDeviceAddress As String
        Public byUseTransport As Byte
        Public wPort As UShort
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public sUserName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public sPassword As String
        Public cbLoginResult As LoginResultCallBack
        Public pUser As IntPtr
        Public bUseAsynLogin As Boolean
        Public byProxyType As Byte
        Public byUseUTCTime As Byte
        Public byLoginMode As Byte
        Public byHttps As Byte
        Public iProxyID As Integer
        Public byVerifyMode As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=119)>
        Public byRes3 As Byte()
    End Structure

    ''' <summary>
    ''' Only dwSize is modelled. What the real structure holds about network interfaces and
    ''' addresses is one reserved block here.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_NETCFG_V50
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1024)>
        Public byRes As Byte()

        Public Sub Init()
            byRes = New Byte(1023) {}
        End Sub
    End Structure

    ''' <summary>
    ''' Trimmed. The real structure has further fields, such as software and hardware versions,
    ''' between the serial number and the type name, and more after the type name.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NET_DVR_DEVICECFG_V40
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public sDVRName As Byte()
        Public dwDVRID As UInteger
        Public dwRecycleRecord As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=48)>
        Public sSerialNumber As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=24)>
        Public byDevTypeName As Byte()
    End Structure
End Class
