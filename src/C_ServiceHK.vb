Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Text

Public Class C_ServiceHK
    ''' <summary>
    ''' Host form that every method here logs to through WriteError_To_Listbox; it is also handed to
    ''' C_MachineEHome, C_GetPerson, C_Threading and the ACS event logger.
    ''' </summary>
    Dim Main As Mainserver

#Region "EHome variable"
    Declare Function PostMessage Lib "User32.dll" Alias "PostMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
    Declare Function SendMessage Lib "User32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

    ''' <summary>
    ''' Mapping object passed unchanged to InsertEventLog.ProcessEhomeAlarmACS for every
    ''' access-control alarm.
    ''' </summary>
    Dim TypeMap_ As New TypeMapEhome()
    Public m_iChanelType As Integer
    Public m_struAmsAddr As HCEHomePublic.NET_EHOME_AMS_ADDRESS = New HCEHomePublic.NET_EHOME_AMS_ADDRESS()
    ''' <summary>
    ''' Server-info template filled by InitParam or InitParamCloud. EHOME_REGISTER and
    ''' FormatRegAddress copy it into each device's registration reply, so a change here changes
    ''' what every device is told.
    ''' </summary>
    Public m_struServInfo As HCEHomeCMS.NET_EHOME_SERVER_INFO_V50 = New HCEHomeCMS.NET_EHOME_SERVER_INFO_V50()
    Public m_struAccessSecure As HCEHomePublic.NET_EHOME_LOCAL_ACCESS_SECURITY = New HCEHomePublic.NET_EHOME_LOCAL_ACCESS_SECURITY()
    Public m_struSendParam As HCEHomePublic.NET_EHOME_SEND_PARAM = New HCEHomePublic.NET_EHOME_SEND_PARAM()
    Public m_struCMSListenPara As HCEHomeCMS.NET_EHOME_CMS_LISTEN_PARAM = New HCEHomeCMS.NET_EHOME_CMS_LISTEN_PARAM()
    ''' <summary>
    ''' Set to 0 by both InitParam variants. InitLibNew writes this value into the security
    ''' structure for the CMS module, and the alarm value below into the same structure for the
    ''' alarm module.
    ''' </summary>
    Dim m_byCmsSecureAccessType As Byte
    Dim m_byAlarmSecureAccessType As Byte


    ''' <summary>
    ''' Copied from IP_server in OnstartServer. All listeners bind to it, and it is the fallback
    ''' address whenever a mapped address comes out empty.
    ''' </summary>
    Dim m_csLocalIP As String = Nothing
    ''' <summary>
    ''' Assigned from the string Port_server by implicit conversion. The text must be a number
    ''' within the Short range or OnstartServer throws. It is the CMS listen port and the fallback
    ''' DAS port.
    ''' </summary>
    Dim m_nPort As Short

    ''' <summary>
    ''' 0 in local mode and 1 in cloud mode. It becomes byUseCmsPort of the UDP alarm listener and
    ''' byEnable of the AMS address given to the CMS module.
    ''' </summary>
    Public m_byUseCmsPort As Integer
    ''' <summary>
    ''' Kept in a field so the delegate handed to native code stays reachable and is not collected
    ''' while the CMS listener can still call it.
    ''' </summary>
    Dim EHOME_REGISTER_Func As HCEHomeCMS.DEVICE_REGISTER_CB = Nothing

    ''' <summary>
    ''' Upper bound for the empty per-device loops in EHOME_REGISTER.
    ''' </summary>
    Public Const MAX_DEVICES As Integer = 1024
    ''' <summary>
    ''' Message identifiers placed in Message structures: deletion for offline devices, addition for
    ''' accepted devices, address change for data type 2.
    ''' </summary>
    Public Const WM_DEL_DEV As Integer = 1027
    Public Const WM_ADD_DEV As Integer = 78
    Public Const WM_CHANGE_IP As Integer = 1030
    Public doc As New XmlDocument()

    ''' <summary>
    ''' Alarm type codes compared with dwAlarmType. Only EHOME_ALARM_ACS leads to processing in
    ''' AlarmMsgCallBack.
    ''' </summary>
    Public Const EHOME_ISAPI_ALARM As Integer = 13
    Public Const EHOME_ALARM_ACS As Integer = 11
    Public Const EHOME_ALARM_FACETEMP As Integer = 21
    Public Const WM_LISTENED_ALARM As Integer = 79

    Public GetPerson As C_GetPerson
    Public InsertEventLog As New C_EventLog()
    Public Face_ As C_getFaceEhome
    Public CardManagement_ As C_getCard
    Public Relog_ As C_Relog
    Public ck_manchineEhome As C_MachineEHome
    Public info_ As C_Info
    Public FilePath_Facehttp As String = ""
    ''' <summary>
    ''' Key returned to devices for data type 3 in EHOME_REGISTER. Empty means the request is only
    ''' logged and nothing is written back.
    ''' </summary>
    Public EhomeKey As String = ""
    ''' <summary>
    ''' Local mode is chosen when IP_server equals IP_Cloud, and cloud mode when they differ. Set
    ''' all three fields before OnstartServer runs.
    ''' </summary>
    Public IP_server As String
    Public Port_server As String
    Public IP_Cloud As String
    Public cThreading As C_Threading
    Public CkConnec As New C_CkConnec()
    Public Service_APIEventLog As New C_APIEventLog()
    ''' <summary>
    ''' Set by OnstartServer: 0 for local mode, 1 for cloud mode.
    ''' </summary>
    Public typeEhome As Integer = 0
    ''' <summary>
    ''' Serial of the most recently registered device, overwritten on every accepted registration
    ''' when no access list is in use.
    ''' </summary>
    Public SN As String = ""
    ''' <summary>
    ''' Shared by all instances. It gates storage-server initialisation in InitLibNew and its
    ''' shutdown in EHome_Closing.
    ''' </summary>
    Public Shared g_bSS_Enable As Boolean = True

    ''' <summary>
    ''' Passed as pUserData to the storage, alarm and CMS listeners, so the SDK hands it back as
    ''' pUser in their callbacks.
    ''' </summary>
    Private Property Handle As IntPtr

    ''' <summary>
    ''' Device-registration callback of the CMS listener. dwDataType selects the event: 0 for online
    ''' (logged as ENUM_DEV_ON), 1 for offline, 2 for address change, 3 for the EHome key, 4 for the
    ''' session key, and 5 for the DAS address. For types 0 and 2, the return value decides whether
    ''' the device is accepted. pInBuffer is the reply buffer the SDK sends back to the device.
    ''' </summary>
    Public Function EHOME_REGISTER(ByVal iUserID As Integer, ByVal dwDataType As Integer, ByVal pOutBuffer As IntPtr, ByVal dwOutLen As UInteger, ByVal pInBuffer As IntPtr, ByVal dwInLen As UInteger, ByVal pUser As IntPtr) As Boolean

        ' i first holds the device-info size and is later reused as a loop index.
        Dim i As Integer = 0
        Dim oneAddLocalDevice As New GlobalDefinition.LOCAL_DEVICE_INFO()
        oneAddLocalDevice.Init()
        i = Marshal.SizeOf(GetType(GlobalDefinition.LOCAL_DEVICE_INFO))

        ' Unmanaged block holding a marshalled LOCAL_DEVICE_INFO, placed in the LParam of the
        ' Message structures built below.
        Dim oneDespcIntPtr As IntPtr = Marshal.AllocHGlobal(i)
        Dim iStep As Integer = 0

        Dim tempRegInfo As New HCEHomeCMS.NET_EHOME_DEV_REG_INFO_V12()
        tempRegInfo.Init()

        'use temp struct pointer
        If pOutBuffer <> Nothing Then
            ' Only data types 0, 2, 3 and 4 carry a NET_EHOME_DEV_REG_INFO_V12 in pOutBuffer. For
            ' types 1 and 5, tempRegInfo keeps the defaults set by Init.
            If (dwDataType = 0 OrElse dwDataType = 3 OrElse dwDataType = 4) OrElse &H2 = dwDataType Then
                tempRegInfo = DirectCast(Marshal.PtrToStructure(pOutBuffer, GetType(HCEHomeCMS.NET_EHOME_DEV_REG_INFO_V12)), HCEHomeCMS.NET_EHOME_DEV_REG_INFO_V12)
            End If
        Else

        End If

        Select Case (dwDataType)
            Case 0
                ' Byte fields are decoded with the system ANSI code page, and trailing NUL padding
                ' is trimmed before logging.
                Main.WriteError_To_Listbox(Encoding.Default.GetString(tempRegInfo.struRegInfo.byDeviceID).TrimEnd(Chr(0)) + " = HCEHomeCMS.ENUM_DEV_ON : " & iUserID & " : " + Now.ToString("dd-MM-yyyy HH:mm:ss"))
                ' The reply with server addresses must be written into pInBuffer. Without that
                ' buffer the device cannot be answered, so registration is refused.
                If pInBuffer = Nothing Then
                    Return False
                End If

                tempRegInfo.struRegInfo.byDeviceID.CopyTo(oneAddLocalDevice.byDeviceID, 0)
                oneAddLocalDevice.iLoginID = iUserID
                tempRegInfo.struRegInfo.sDeviceSerial.CopyTo(oneAddLocalDevice.sDeviceSerial, 0)
                Dim DeviceSerial As Byte() = New Byte(12) {}
                tempRegInfo.struRegInfo.sDeviceSerial.CopyTo(DeviceSerial, 0)

                ' session key
                Dim sSessionKey As Byte() = New Byte(17 - 1) {}
                ' Copies the session key into a 17-byte local array.
                tempRegInfo.struRegInfo.bySessionKey.CopyTo(sSessionKey, 0)

                ' Maps the first character of the protocol version text to a major version. A
                ' leading '2' gives 2 and '4' gives 4; anything else, for example "5.0", gives 5.
                ' The version decides which serial field is matched and whether the MQTT port is
                ' handed out.
                If tempRegInfo.struRegInfo.byDevProtocolVersion(0) = Asc("2") Then
                    oneAddLocalDevice.dwVersion = 2

                ElseIf Asc("4") = tempRegInfo.struRegInfo.byDevProtocolVersion(0) Then
                    oneAddLocalDevice.dwVersion = 4
                Else
                    oneAddLocalDevice.dwVersion = 5
                End If
                Dim tempAddress As HCEHomeCMS.NET_EHOME_SERVER_INFO_V50 = New HCEHomeCMS.NET_EHOME_SERVER_INFO_V50()

                tempAddress.Init()
                tempAddress = DirectCast(Marshal.PtrToStructure(pInBuffer, GetType(HCEHomeCMS.NET_EHOME_SERVER_INFO_V50)), HCEHomeCMS.NET_EHOME_SERVER_INFO_V50)

                ' The structure just read from pInBuffer is replaced by the m_struServInfo
                ' template. The reply therefore always starts from the server's configured
                ' addresses, not from what the SDK pre-filled.
                tempAddress = m_struServInfo

                Dim iInbufferLen As Integer = Marshal.SizeOf(tempAddress)
                ' The reply goes through an unmanaged copy so FormatRegAddress, reached through
                ' GetAddressByType type 0, can rewrite alarm and picture addresses in place. It is
                ' then read back. Version 0 is passed, so the version-5 port change inside
                ' FormatRegAddress is not applied here; it is done just below.
                Dim ptrAddress As IntPtr = Marshal.AllocHGlobal(iInbufferLen)
                Marshal.StructureToPtr(tempAddress, ptrAddress, False)
                Dim typeTemp As Integer = 0
                GetAddressByType(0, 0, ptrAddress, iInbufferLen, typeTemp, 0)
                tempAddress = DirectCast(Marshal.PtrToStructure(ptrAddress, GetType(HCEHomeCMS.NET_EHOME_SERVER_INFO_V50)), HCEHomeCMS.NET_EHOME_SERVER_INFO_V50)
                If g_bSS_Enable Then

                    For i = 0 To MAX_DEVICES - 1

                    Next
                End If

                ' EHome 5.0 devices are given the port of the MQTT alarm listener as their TCP
                ' alarm port. That port is 7334 in local mode and 8899 in cloud mode.
                If 5 = oneAddLocalDevice.dwVersion Then
                    tempAddress.struTCPAlarmSever.wPort = m_wAlarmServerMqttPort
                End If
                ' Writes the finished server info into pInBuffer for the SDK to send to the
                ' device.
                Marshal.StructureToPtr(tempAddress, pInBuffer, False)

                ' With the access list on, a device is accepted only if its serial matches one of
                ' the 64 list entries. Version 2 devices are compared by device ID; version 4 and
                ' 5 devices are compared by serial. No match falls through to the Return False
                ' below.
                If m_bUseAccessList Then
                    For i = 0 To 64 - 1
                        If 4 > oneAddLocalDevice.dwVersion Then
                            If IsSameSerial(tempRegInfo.struRegInfo.byDeviceID, m_stAccessDeviceList(i).sSerialNumber) Then  ' 2.0 device
                                Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                                Dim msg As Message = New Message()
                                msg.Msg = WM_ADD_DEV
                                msg.LParam = oneDespcIntPtr
                                Return True
                            End If
                        Else
                            If IsSameSerial(tempRegInfo.struRegInfo.sDeviceSerial, m_stAccessDeviceList(i).sSerialNumber) Then  ' 4.0 and 5.0 device
                                Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                                Dim msg As Message = New Message()
                                msg.Msg = WM_ADD_DEV
                                msg.LParam = oneDespcIntPtr
                                Return True ' Access control list
                            End If
                        End If
                    Next i
                Else
                    ' Without an access list every online device is accepted. A fresh
                    ' C_MachineEHome is created, and the device ID, login ID and serial are
                    ' registered through it.
                    Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                    Dim msg As Message = New Message()
                    msg.Msg = WM_ADD_DEV
                    msg.LParam = oneDespcIntPtr
                    ck_manchineEhome = New C_MachineEHome(Main)
                    SN = Encoding.Default.GetString(tempRegInfo.struRegInfo.sDeviceSerial).TrimEnd(Chr(0))
                    ck_manchineEhome.RegisterEhome(Encoding.Default.GetString(tempRegInfo.struRegInfo.byDeviceID).TrimEnd(Chr(0)), iUserID, SN)
                    Return True
                    ' Non access control list
                End If
                ' Reached only when the access list is on and no entry matched, so the device is
                ' rejected.
                Return False
            Case 1
                ' Offline handling records the time for this login ID. It relies on
                ' ck_manchineEhome having been created by an earlier online registration.
                Dim msg As String = ck_manchineEhome.UpdateTimetoDatabase(iUserID)
                Main.WriteError_To_Listbox(msg & " = HCEHomeCMS.ENUM_DEV_OFF " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Marshal.StructureToPtr(iUserID, oneDespcIntPtr, False)
                Dim msgDelDev As Message = New Message()
                msgDelDev.Msg = WM_DEL_DEV
                msgDelDev.LParam = oneDespcIntPtr

                ' Offline events always return False.
                Return False
            Case 3 ' echostream key callback
                ' With no key configured, this logs a prompt to set EhomeKey in Config.exe and
                ' leaves pInBuffer untouched.
                If EhomeKey = "" Then
                    Main.WriteError_To_Listbox("ใส่ EhomeKey จากตั้งค่า Config.exe")
                Else
                    ' The key's ANSI bytes are copied into byEhomeKey. Array.Copy throws if the
                    ' key is longer than that array.
                    Dim oByEhomeKEy As Byte() = Encoding.Default.GetBytes(EhomeKey)
                    Dim len As Integer = oByEhomeKEy.Length
                    Array.Copy(oByEhomeKEy, oneAddLocalDevice.byEhomeKey, len)
                    Dim LocalDeviceInfoLen As Integer = Marshal.SizeOf(GetType(GlobalDefinition.LOCAL_DEVICE_INFO))

                    oneDespcIntPtr = Marshal.AllocHGlobal(LocalDeviceInfoLen)
                    Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                    ' Exactly 32 bytes are written into pInBuffer, taken from the start of
                    ' byEhomeKey. A short key is followed by whatever byEhomeKey held after Init.
                    Dim StrOutKey As Byte() = New Byte(32 - 1) {}
                    oneAddLocalDevice.byEhomeKey.CopyTo(StrOutKey, 0)
                    Marshal.Copy(StrOutKey, 0, pInBuffer, 32)

                End If

            Case 4
                ' The device's session key is registered under its device ID with both the CMS and
                ' the alarm modules, so both hold the same key for that device.
                Dim devSessionKey As HCEHomePublic.NET_EHOME_DEV_SESSIONKEY = New HCEHomePublic.NET_EHOME_DEV_SESSIONKEY()
                devSessionKey.Init()
                tempRegInfo.struRegInfo.byDeviceID.CopyTo(devSessionKey.sDeviceID, 0)
                tempRegInfo.struRegInfo.bySessionKey.CopyTo(devSessionKey.sSessionKey, 0)
                ''Update Session Key
                HCEHomeCMS.NET_ECMS_SetDeviceSessionKey(devSessionKey)
                HCEHomeAlarm.NET_EALARM_SetDeviceSessionKey(devSessionKey)
                Exit Select
            Case 5
                Dim sIP As String = ""
                Dim pIpAddress As IntPtr = IntPtr.Zero
                Dim ispPort As Integer = 0

                ' In cloud mode GetDasAddress sets ispPort to Port_server. In local mode ispPort
                ' stays 0, and the fallback below applies.
                GetAddressByType(3, 0, pIpAddress, 128, ispPort, 4)

                ' Both branches yield the value of IP_Cloud: when the two are equal, m_csLocalIP
                ' is that same text.
                If IP_Cloud = m_csLocalIP Then
                    sIP = m_csLocalIP
                Else
                    sIP = IP_Cloud
                End If

                ' A port of 0 means no mapped port was supplied, so the CMS listen port is used.
                If ispPort = 0 Then
                    ispPort = m_nPort
                End If

                Dim strPort As String = ispPort.ToString()
                ' Builds a DAS JSON reply by hand. With port 7660, for example, ServerID becomes
                ' "das_" + sIP + "_7660", and Port and UdpPort are both the bare number 7660. The
                ' Domain value is fixed text.
                Dim DAS_REGISTER = "{" & Chr(34) & "Type" & Chr(34) & ":" & Chr(34) & "DAS" & Chr(34) & "," & Chr(34) & "DasInfo" & Chr(34) & ":{" & Chr(34) & "Address" & Chr(34) & ":" & Chr(34) & sIP & Chr(34) & "," & Chr(34) & "Domain" & Chr(34) & ":" & Chr(34) & "test.ys7.com" & Chr(34) & "," & Chr(34) & "ServerID" & Chr(34) & ":" & Chr(34) & "das_" & sIP & "_" & strPort & Chr(34) & "," & Chr(34) & "Port" & Chr(34) & ":" & strPort & "," & Chr(34) & "UdpPort" & Chr(34) & ":" & strPort & "}}"

                Dim bytesDAS_REGISTER As Byte() = Encoding.Default.GetBytes(DAS_REGISTER)
                ' The JSON is written into the reply buffer as ANSI bytes.
                Marshal.Copy(bytesDAS_REGISTER, 0, pInBuffer, bytesDAS_REGISTER.Length)
                Exit Select
            ' Address change: fills the same device info and version as type 0 and applies the
            ' same access-list rules. It neither writes a server-info reply nor registers the
            ' device with C_MachineEHome.
            Case 2
                Dim bySessionKey As Byte() = New Byte(32 - 1) {}
                For i = 0 To MAX_DEVICES - 1

                Next

                Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                Dim msg As New Message()
                msg.Msg = WM_CHANGE_IP
                msg.LParam = oneDespcIntPtr

                ' Fills the device record from the registration data and the login ID.
                tempRegInfo.struRegInfo.byDeviceID.CopyTo(oneAddLocalDevice.byDeviceID, 0)
                oneAddLocalDevice.iLoginID = iUserID
                tempRegInfo.struRegInfo.sDeviceSerial.CopyTo(oneAddLocalDevice.sDeviceSerial, 0)
                Dim DeviceSerial As Byte() = New Byte(12) {}
                tempRegInfo.struRegInfo.sDeviceSerial.CopyTo(DeviceSerial, 0)

                ' Same version mapping as for online devices: '2' gives 2, '4' gives 4, anything
                ' else gives 5.
                If Asc("2") = tempRegInfo.struRegInfo.byDevProtocolVersion(0) Then
                    oneAddLocalDevice.dwVersion = 2
                ElseIf Asc("4") = tempRegInfo.struRegInfo.byDevProtocolVersion(0) Then
                    oneAddLocalDevice.dwVersion = 4
                Else
                    oneAddLocalDevice.dwVersion = 5
                End If

                ' Same acceptance rule as type 0: a list match accepts, no match falls through to
                ' Return False, and no list accepts every device.
                If m_bUseAccessList Then
                    For i = 0 To 64 - 1
                        If 4 > oneAddLocalDevice.dwVersion Then
                            If IsSameSerial(tempRegInfo.struRegInfo.byDeviceID, m_stAccessDeviceList(i).sSerialNumber) Then

                                Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                                Dim messageAccess As New Message()
                                messageAccess.Msg = WM_ADD_DEV
                                messageAccess.LParam = oneDespcIntPtr
                                Return True
                            End If
                        Else
                            If IsSameSerial(tempRegInfo.struRegInfo.sDeviceSerial, m_stAccessDeviceList(i).sSerialNumber) Then

                                Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                                Dim messageAccess As New Message()
                                messageAccess.Msg = WM_ADD_DEV
                                messageAccess.LParam = oneDespcIntPtr

                                Return True
                            End If
                        End If
                    Next i
                Else

                    Marshal.StructureToPtr(oneAddLocalDevice, oneDespcIntPtr, False)
                    Dim messageNoAccessList As New Message()
                    messageNoAccessList.Msg = WM_ADD_DEV
                    messageNoAccessList.LParam = oneDespcIntPtr

                    Return True
                End If
                Return False
        End Select
        ' Data types 3, 4 and 5, and any unlisted type, report success.
        Return True
    End Function

#End Region
    ''' <summary>
    ''' Creates the helper objects. ck_manchineEhome is not created here; each accepted registration
    ''' creates one.
    ''' </summary>
    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        GetPerson = New C_GetPerson(xMain)
        cThreading = New C_Threading(xMain)
        Face_ = New C_getFaceEhome(FilePath_Face)
        CardManagement_ = New C_getCard()
        Relog_ = New C_Relog()
        info_ = New C_Info()
    End Sub

    ''' <summary>
    ''' Start-up entry point. It copies IP_server and Port_server into the listen fields, picks
    ''' local or cloud parameters by comparing IP_server with IP_Cloud, then initialises the SDK
    ''' modules and starts listening.
    ''' </summary>
    Public Sub OnstartServer()
        Main.WriteError_To_Listbox("---Ehome----OnstartServer : " & Now)
        m_iChanelType = 2 ' ‡ªìπ CMS ‡∂“‡‚À¡¥’ 1 ‡ªìπ AMS
        m_csLocalIP = IP_server
        m_nPort = Port_server
        ' Init must run before InitParam or InitParamCloud fill the template, because those only
        ' set selected fields.
        m_struServInfo.Init()
        If IP_server = IP_Cloud Then
            InitParam()
            typeEhome = 0
        Else
            InitParamCloud()
            typeEhome = 1
        End If
        InitLibNew()

    End Sub
    ''' <summary>
    ''' Local-mode server template. Devices send keep-alives every 15 seconds and time out after 6
    ''' misses. Alarms use UDP 7332, TCP 7333 and MQTT 7334. NTP uses port 123 hourly, and the
    ''' picture storage server listens on 10003, all at IP_server.
    ''' </summary>
    Public Sub InitParam()
        m_struServInfo.dwKeepAliveSec = 15
        m_struServInfo.dwTimeOutCount = 6
        m_struServInfo.dwAlarmServerType = 2 '1-TCP, 2-UDP

        Dim temp As String = IP_server
        ' String.CopyTo writes the IP characters into the char array from index 0. Text longer
        ' than szIP throws, and shorter text leaves the rest of the array as Init left it.
        temp.CopyTo(0, m_struServInfo.struTCPAlarmSever.szIP, 0, temp.Length)
        temp.CopyTo(0, m_struServInfo.struUDPAlarmSever.szIP, 0, temp.Length)
        m_struServInfo.struUDPAlarmSever.wPort = 7332
        m_struServInfo.struTCPAlarmSever.wPort = 7333
        ' Port handed to version 5 devices and used for the MQTT alarm listener in InitLibNew.
        m_wAlarmServerMqttPort = 7334
        ' 0 keeps the UDP alarm listener off the CMS port and passes 0 as the AMS byEnable value.
        m_byUseCmsPort = 0

        temp = IP_server
        temp.CopyTo(0, m_struServInfo.struNTPSever.szIP, 0, temp.Length)
        m_struServInfo.struNTPSever.wPort = 123
        m_struServInfo.dwNTPInterval = 3600

        m_struServInfo.dwPicServerType = 3 '1=tomcat, 2= SS 4.0 ,3=SS 5.0

        temp = IP_server
        PicServerip = temp
        temp.CopyTo(0, m_struServInfo.struPictureSever.szIP, 0, temp.Length)
        m_struServInfo.struPictureSever.wPort = 10003          'and 5.0
        PicServerPort = 10003


        m_byCmsSecureAccessType = 0
        m_byAlarmSecureAccessType = 0
        m_byStreamSecureAccessType = 0
    End Sub
    ''' <summary>
    ''' Cloud-mode template. It differs from InitParam in using IP_Cloud for every address, 7558 for
    ''' both UDP and TCP alarms, 8899 for MQTT, and a byUseCmsPort of 1.
    ''' </summary>
    Public Sub InitParamCloud()
        m_struServInfo.dwKeepAliveSec = 15
        m_struServInfo.dwTimeOutCount = 6
        m_struServInfo.dwAlarmServerType = 2 '1-TCP, 2-UDP

        Dim temp As String = IP_Cloud
        temp.CopyTo(0, m_struServInfo.struTCPAlarmSever.szIP, 0, temp.Length)
        temp.CopyTo(0, m_struServInfo.struUDPAlarmSever.szIP, 0, temp.Length)
        m_struServInfo.struUDPAlarmSever.wPort = 7558
        m_struServInfo.struTCPAlarmSever.wPort = 7558
        m_wAlarmServerMqttPort = 8899
        m_byUseCmsPort = 1

        temp = IP_Cloud
        temp.CopyTo(0, m_struServInfo.struNTPSever.szIP, 0, temp.Length)
        m_struServInfo.struNTPSever.wPort = 123
        m_struServInfo.dwNTPInterval = 3600

        m_struServInfo.dwPicServerType = 3 '1=tomcat, 2= SS 4.0 ,3=SS 5.0

        temp = IP_Cloud
        PicServerip = temp
        temp.CopyTo(0, m_struServInfo.struPictureSever.szIP, 0, temp.Length)
        m_struServInfo.struPictureSever.wPort = 10003  'and 5.0
        PicServerPort = 10003

        m_byCmsSecureAccessType = 0
        m_byAlarmSecureAccessType = 0
        m_byStreamSecureAccessType = 0
    End Sub

    ''' <summary>
    ''' Brings up the SDK modules in order: the storage server (if enabled), then the alarm module
    ''' with its UDP and MQTT listeners, then the CMS module with its security, AMS, send parameters
    ''' and listener. The CMS listener, which triggers EHOME_REGISTER, starts last, after the alarm
    ''' and storage listeners whose ports it hands to devices.
    ''' </summary>
    Public Sub InitLibNew()
        Dim struPath As String = Application.StartupPath + "\EHomeSdkLog\"
        ' The SDK log path is passed as a fixed 128-character array. A startup path longer than
        ' that makes CopyTo throw.
        Dim structPath As Char() = New Char(128 - 1) {}

        struPath.CopyTo(0, structPath, 0, struPath.Length)
        If g_bSS_Enable Then

            ' Level 3 logging to the EHomeSdkLog folder, as for the alarm and CMS modules below.
            HCEHomeSS.NET_ESS_Init()
            HCEHomeSS.NET_ESS_SetLogToFile(3, structPath, True)

            ' HTTPS listening is set up only when m_bHttps is True; its default is False.
            If m_bHttps Then
                Dim struHttps As HCEHomeSS.NET_EHOME_SS_LISTEN_HTTPS_PARAM = New HCEHomeSS.NET_EHOME_SS_LISTEN_HTTPS_PARAM()
                struHttps.Init()
                struHttps.byHttps = 1
                struHttps.byCertificateFileType = 0
                struHttps.byPrivateKeyFileType = 0
                struHttps.szUserCertificateFile = "C:\Certificate\server.pem"
                struHttps.szUserPrivateKeyFile = "C:\Certificate\server.pem"
                struHttps.dwSSLVersion = 0
                HCEHomeSS.NET_ESS_SetListenHttpsParam(struHttps)
            End If
            ' Builds the public address of the storage server for NET_ESS_SetSDKInitCfg.
            Dim struAddress As HCEHomePublic.NET_EHOME_IPADDRESS = New HCEHomePublic.NET_EHOME_IPADDRESS()

            struAddress.Init()
            Dim pAddress As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(struAddress))
            Marshal.StructureToPtr(struAddress, pAddress, False)

            Dim dwPort As Integer = 0
            Dim wDataLen As Integer = Marshal.SizeOf(struAddress.wPort)

            struAddress = DirectCast(Marshal.PtrToStructure(pAddress, GetType(HCEHomePublic.NET_EHOME_IPADDRESS)), HCEHomePublic.NET_EHOME_IPADDRESS)

            ' dwPort is 0, so wPort becomes 0. The check below then replaces it with the picture
            ' server port, 10003 in both modes.
            struAddress.wPort = Short.Parse(dwPort.ToString())
            If struAddress.wPort = Nothing Then
                struAddress.wPort = m_struServInfo.struPictureSever.wPort
            End If
            ' Copies 128 characters of the picture server IP. Both szIP arrays must hold at least
            ' 128 elements.
            Array.Copy(m_struServInfo.struPictureSever.szIP, 0, struAddress.szIP, 0, 128)
            Dim structureSize As Integer = Marshal.SizeOf(struAddress)

            Dim ptrPublicAddress As IntPtr = Marshal.AllocHGlobal(structureSize)
            Marshal.StructureToPtr(struAddress, ptrPublicAddress, False)

            If (HCEHomeSS.NET_ESS_SetSDKInitCfg(HCEHomeSS.NET_EHOME_SS_INIT_CFG_TYPE.NET_EHOME_SS_INIT_CFG_PUBLIC_IP_PORT, ptrPublicAddress)) Then
            End If

            ' The configuration call has returned, so the unmanaged copy is released right away.
            Marshal.FreeHGlobal(ptrPublicAddress)

            ' The storage listener binds to the local IP on the picture server port and uses
            ' security mode 1 with fixed KMS and access-key settings.
            Dim struSSListen As HCEHomeSS.NET_EHOME_SS_LISTEN_PARAM = New HCEHomeSS.NET_EHOME_SS_LISTEN_PARAM()
            struSSListen.Init()
            struSSListen.struAddress.Init()
            m_csLocalIP.CopyTo(0, struSSListen.struAddress.szIP, 0, m_csLocalIP.Length)
            struSSListen.struAddress.wPort = m_struServInfo.struPictureSever.wPort
            struSSListen.szKMS_UserName = "test" ' kms config for stream-encryption
            struSSListen.szKMS_Password = "12345"
            struSSListen.szAccessKey = "test"
            struSSListen.szSecretKey = "12345"
            struSSListen.bySecurityMode = 1

            ' The storage callback delegate is held in fields so it outlives this method while
            ' native code can call SS_Storage_Callback.
            StroageCallBack = New HCEHomeSS.EHomeSSStorageCallBack(AddressOf SS_Storage_Callback)
            struSSListen.fnSStorageCb = StroageCallBack
            ptrStroageCallBack = StroageCallBack


            struSSListen.pUserData = Handle
            ' A handle of -1 means the listen failed. The failure is logged, and start-up
            ' continues with the alarm and CMS modules.
            m_lSSHandle = HCEHomeSS.NET_ESS_StartListen(struSSListen)
            If m_lSSHandle = -1 Then

                Main.WriteError_To_Listbox("NET_ESS_StartListen Failed, port" + struSSListen.struAddress.wPort.ToString)

            Else

            End If
        End If

        Dim ret As Boolean = False
        ' ret is overwritten by the CMS initialisation further down.
        ret = HCEHomeAlarm.NET_EALARM_Init()
        '#USE_SS

        'end set secure for alarm 3000/3001, 9-16-2011
        m_struAccessSecure.dwSize = CType(Marshal.SizeOf(m_struAccessSecure), UInteger)
        ' dwSize is filled from the marshalled size so the SDK can check which structure it
        ' received.
        m_struAccessSecure.byAccessSecurity = m_byAlarmSecureAccessType

        ' One unmanaged buffer serves both the alarm and the CMS security settings. It is freed on
        ' the early return below or at the end of the method.
        Dim ptrSecure As IntPtr = Marshal.AllocHGlobal(CType(m_struAccessSecure.dwSize, Integer))
        Marshal.StructureToPtr(m_struAccessSecure, ptrSecure, False)
        If HCEHomeAlarm.NET_EALARM_SetSDKLocalCfg(HCEHomePublic.NET_EHOME_LOCAL_CFG_TYPE.ACTIVE_ACCESS_SECURITY, ptrSecure) = False Then
            Main.WriteError_To_Listbox("NET_EALARM_SetSDKLocalCfg ACTIVE_ACCESS_SECURITY Failed")
        Else

        End If
        'Set TCP alarm listen parameter
        If 1 = m_struServInfo.dwAlarmServerType Then
            ' dwAlarmServerType is 2 after both InitParam and InitParamCloud, so this TCP block is
            ' skipped on the OnstartServer path.
            Dim struTcpListen As HCEHomeAlarm.NET_EHOME_ALARM_LISTEN_PARAM = New HCEHomeAlarm.NET_EHOME_ALARM_LISTEN_PARAM()
            struTcpListen.Init()
            Dim temp As String = m_csLocalIP
            temp.CopyTo(0, struTcpListen.struAddress.szIP, 0, temp.Length)
            struTcpListen.byProtocolType = 0  '0-TCP, 1-UDP, 2-MQTT
            struTcpListen.struAddress.wPort = m_struServInfo.struTCPAlarmSever.wPort

            ptrTcpAlarm = New HCEHomeAlarm.EHomeMsgCallBack(AddressOf AlarmMsgCallBack)
            struTcpListen.fnMsgCb = ptrTcpAlarm
            struTcpListen.pUserData = Handle
        End If

        ' One parameter structure is used for two listeners: first UDP (protocol 1) on the UDP
        ' alarm port, then MQTT (protocol 2) on m_wAlarmServerMqttPort. Both deliver to
        ' AlarmMsgCallBack.
        Dim struListen As HCEHomeAlarm.NET_EHOME_ALARM_LISTEN_PARAM = New HCEHomeAlarm.NET_EHOME_ALARM_LISTEN_PARAM()
        struListen.struAddress.Init()
        m_csLocalIP.CopyTo(0, struListen.struAddress.szIP, 0, m_csLocalIP.Length)
        ' Held in a field so the alarm callback delegate stays reachable for native code.
        ptrMqtt = New HCEHomeAlarm.EHomeMsgCallBack(AddressOf AlarmMsgCallBack)

        struListen.fnMsgCb = ptrMqtt     ' fnMsgCb ฟังก์ชันใน callback
        struListen.pUserData = Handle    'Handle  ตัวแปร ที่ส่งเข้า callback
        struListen.byUseCmsPort = 0
        struListen.byUseThreadPool = 0
        struListen.byProtocolType = 1
        struListen.struAddress.wPort = m_struServInfo.struUDPAlarmSever.wPort
        ' This overrides the 0 set a few lines up, so the UDP listener shares the CMS port only in
        ' cloud mode.
        struListen.byUseCmsPort = m_byUseCmsPort

        m_lUdpAlarmHandle = HCEHomeAlarm.NET_EALARM_StartListen(struListen)

        ' The MQTT listener always runs with byUseCmsPort 0 on its own port.
        struListen.byUseCmsPort = 0
        struListen.byProtocolType = 2
        struListen.struAddress.wPort = m_wAlarmServerMqttPort
        m_lEhome50AlarmHandle = HCEHomeAlarm.NET_EALARM_StartListen(struListen)
        If m_lEhome50AlarmHandle = -1 Then

        Else

            m_lEhome50AlarmHandle = m_lEhome50AlarmHandle
        End If

        If m_wAlarmServerMqttPort = m_struServInfo.struTCPAlarmSever.wPort Then
        End If
        If m_lUdpAlarmHandle = -1 Then

            Main.WriteError_To_Listbox("NET_EALARM_StartListen Failed, port" + struListen.struAddress.wPort.ToString)

        Else


        End If

        ' Alarm module logging goes to the same folder at level 3.
        HCEHomeAlarm.NET_EALARM_SetLogToFile(3, structPath, True)
        HCEHomeAlarm.NET_EALARM_GetBuildVersion()
        '# End USE_ALARM


        ' # USE_CMS alarm0
        'ƒÌèÙ ﬂ Ûìíì ﬂ∆ÌìÊ ¬≈≈

        ret = HCEHomeCMS.NET_ECMS_Init()
        If ret = False Then


            Dim temp = String.Format("{0}", HCEHomeCMS.NET_ECMS_GetLastError())

        End If

        ' The path is copied again before the CMS log setup.
        struPath.CopyTo(0, structPath, 0, struPath.Length)
        ret = HCEHomeCMS.NET_ECMS_SetLogToFile(3, structPath, True)

        ' The same security buffer is refilled with the CMS access type before being passed to the
        ' CMS module.
        m_struAccessSecure.byAccessSecurity = m_byCmsSecureAccessType
        Marshal.StructureToPtr(m_struAccessSecure, ptrSecure, False)
        If HCEHomeCMS.NET_ECMS_SetSDKLocalCfg(HCEHomePublic.NET_EHOME_LOCAL_CFG_TYPE.ACTIVE_ACCESS_SECURITY, ptrSecure) = False Then

            Main.WriteError_To_Listbox("NET_ECMS_SetSDKLocalCfg ACTIVE_ACCESS_SECURITY Failed")

            ' On failure the shared buffer is freed and the method returns. The AMS address, send
            ' parameters and CMS listener are then not set up, so no device can register.
            Marshal.FreeHGlobal(ptrSecure) ' release memory
            Return
        Else


        End If

        ' The AMS address points at the local IP and UDP alarm port. byEnable is 0 in local mode
        ' and 1 in cloud mode.
        m_struAmsAddr.struAddress.Init()
        m_csLocalIP.CopyTo(0, m_struAmsAddr.struAddress.szIP, 0, m_csLocalIP.Length)
        m_struAmsAddr.struAddress.wPort = m_struServInfo.struUDPAlarmSever.wPort
        'Çí„ Set Message Envelope :NET_EHOME_AMS_ADDRESS
        '#USE_CMSALL

        '7549 port
        m_struAmsAddr.byEnable = m_byUseCmsPort
        m_struAmsAddr.dwSize = Marshal.SizeOf(m_struAmsAddr)

        ' The structure is marshalled into a temporary block for the configuration call, then
        ' freed after it.
        Dim ptrAms As IntPtr = Marshal.AllocHGlobal(m_struAmsAddr.dwSize)
        Marshal.StructureToPtr(m_struAmsAddr, ptrAms, False)

        If HCEHomeCMS.NET_ECMS_SetSDKLocalCfg(HCEHomePublic.NET_EHOME_LOCAL_CFG_TYPE.AMS_ADDRESS, ptrAms) = False Then


            Main.WriteError_To_Listbox("open cms-alarm Failed 7333")
        Else


        End If
        Marshal.FreeHGlobal(ptrAms)  'release memory
        '#USE_CMS end

        '#USE_SendParam_Begin
        m_struSendParam.dwRecvTimeOut = 0
        ' Messages are sent twice, with a receive timeout of 0.
        m_struSendParam.bySendTimes = 2
        ' Reserved bytes are allocated at 127 elements so the structure marshals at its declared
        ' size.
        m_struSendParam.byRes2 = New Byte(126) {}

        m_struSendParam.dwSize = Marshal.SizeOf(m_struSendParam)

        Dim ptrSend As IntPtr = Marshal.AllocHGlobal(m_struSendParam.dwSize)
        Marshal.StructureToPtr(m_struSendParam, ptrSend, False)
        If HCEHomeCMS.NET_ECMS_SetSDKLocalCfg(HCEHomePublic.NET_EHOME_LOCAL_CFG_TYPE.SEND_PARAM, ptrSend) = False Then

            Main.WriteError_To_Listbox("NET_ECMS_SetSDKLocalCfg SEND_PARAM failed")
        Else

        End If
        Marshal.FreeHGlobal(ptrSend) ' release memory

        '#USE_CMSList starts
        'Request for device registering, you should accomplish the function: DEVICE_REGISTER_CB
        m_struCMSListenPara.struAddress.Init()
        ' The CMS listener binds to the local IP and the port from Port_server.
        m_csLocalIP.CopyTo(0, m_struCMSListenPara.struAddress.szIP, 0, m_csLocalIP.Length)
        m_struCMSListenPara.struAddress.wPort = m_nPort
        ' Kept in EHOME_REGISTER_Func so the registration callback is not collected while the
        ' listener runs.
        EHOME_REGISTER_Func = New HCEHomeCMS.DEVICE_REGISTER_CB(AddressOf EHOME_REGISTER)
        m_struCMSListenPara.fnCB = EHOME_REGISTER_Func
        m_struCMSListenPara.pUserData = Handle
        m_struCMSListenPara.byRes = New Byte(32 - 1) {}

        '   end USE_CMSList

        Dim ptrListen As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(m_struCMSListenPara))
        Marshal.StructureToPtr(m_struCMSListenPara, ptrListen, False)
        Dim lListenHandle As Integer = -1
        ' NET_ECMS_StartListen takes the structure itself; a handle of -1 is logged as a failure.
        lListenHandle = HCEHomeCMS.NET_ECMS_StartListen(m_struCMSListenPara)
        Marshal.FreeHGlobal(ptrListen)
        If lListenHandle = -1 Then

            Main.WriteError_To_Listbox("NET_ECMS_StartListen Failed")

        Else


        End If
        HCEHomeCMS.NET_ECMS_GetBuildVersion()
        ' Releases the security buffer shared by the alarm and CMS configuration.
        Marshal.FreeHGlobal(ptrSecure) ' release memory
    End Sub


    ''' <summary>
    ''' Sorts a request into one of five address helpers by iType: 0 for the registration reply, 1
    ''' for stream, 2 for audio, 3 for DAS, 4 for the picture server. iMapType ends as 1 in cloud
    ''' mode, where IP_Cloud differs from the local IP, and as -1 in local mode. Any other iType
    ''' does nothing.
    ''' </summary>
    Private Sub GetAddressByType(iType As Integer, dwVersion As Integer, ByRef pOutValue As IntPtr, dwOutLen As Integer, ByRef pSubValue As Integer, dwSubLen As Integer)

        Dim iMapType As Integer = -1
        Try
            If IP_Cloud = m_csLocalIP Then  ' ”«πÕπ°“√„™¢È°‡ø§
                iMapType = 0
            Else
                iMapType = 1
            End If

            ' Traces to -1 or 1. For example, equal IPs give 0, which fails the first two tests
            ' and ends as -1.
            If 1 <> iMapType AndAlso -1 <> iMapType AndAlso 0 <> iMapType Then
                iMapType = -1

            ElseIf 1 = iMapType Then
                iMapType = 1
            Else


                iMapType = -1
            End If
        Catch
        End Try

        If 0 = iType Then

            FormatRegAddress(pOutValue, dwOutLen, dwVersion, iMapType, doc)
        ElseIf 1 = iType Then

            GetStreamAddress(pOutValue, dwOutLen, pSubValue, dwSubLen, iMapType, doc)
        ElseIf 2 = iType Then

            GetAudioAddress(pOutValue, dwOutLen, pSubValue, dwSubLen, iMapType, doc)
        ElseIf 3 = iType Then

            GetDasAddress(pOutValue, dwOutLen, pSubValue, dwSubLen, iMapType, doc)
        ElseIf 4 = iType Then
            GetPicServerAddress(pOutValue, dwOutLen, pSubValue, dwSubLen, iMapType, doc)
        End If

    End Sub
    ''' <summary>
    ''' NUL-fills the array so a shorter new IP leaves no characters of the old one behind.
    ''' </summary>
    Private Sub ClearCharArr(ByRef source As Char())

        For i As Integer = 0 To source.Length - 1
            source(i) = ControlChars.NullChar
        Next i
    End Sub
    Private Function IsNULLAddress(pOutValue As IntPtr) As Boolean

        Dim tempAddress As String = Marshal.PtrToStringAnsi(pOutValue)
        If tempAddress.Length = 0 OrElse tempAddress = "0.0.0.0" Then
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Fills the registration reply from the server template. In cloud mode (iMapType 1) it
    ''' rewrites the alarm IPs to the cloud address on UDP 7669 and TCP 7668 (7667 for version 5),
    ''' and the picture server to the cloud address on 10003. Any alarm IP still empty afterwards is
    ''' replaced by the local IP.
    ''' </summary>
    Private Sub FormatRegAddress(ByRef pOutValue As IntPtr, dwOutLen As Integer, dwVersion As Integer, iMapType As Integer, ByRef doc As XmlDocument)

        Dim netAddress As HCEHomeCMS.NET_EHOME_SERVER_INFO_V50 = New HCEHomeCMS.NET_EHOME_SERVER_INFO_V50()
        netAddress.Init()
        netAddress = DirectCast(Marshal.PtrToStructure(pOutValue, GetType(HCEHomeCMS.NET_EHOME_SERVER_INFO_V50)), HCEHomeCMS.NET_EHOME_SERVER_INFO_V50)
        ' As in EHOME_REGISTER, the structure read from the buffer is replaced by the
        ' m_struServInfo template.
        netAddress = m_struServInfo
        Dim mapAddress As String = Nothing

        If 5 = dwVersion Then
            netAddress.struTCPAlarmSever.wPort = m_wAlarmServerMqttPort
        End If
        If 1 = iMapType Then
            ' Both branches give the value of IP_Cloud.
            If IP_Cloud = m_csLocalIP Then  ' ภาคนอก
                mapAddress = m_csLocalIP
            Else
                mapAddress = IP_Cloud
            End If

            ClearCharArr(netAddress.struTCPAlarmSever.szIP)
            ClearCharArr(netAddress.struUDPAlarmSever.szIP)

            mapAddress.CopyTo(0, netAddress.struTCPAlarmSever.szIP, 0, mapAddress.Length)
            mapAddress.CopyTo(0, netAddress.struUDPAlarmSever.szIP, 0, mapAddress.Length)
            netAddress.struUDPAlarmSever.wPort = 7669
            netAddress.struTCPAlarmSever.wPort = 7668
            If 5 = dwVersion Then
                netAddress.struTCPAlarmSever.wPort = 7667
            End If
            Dim mapPicAddress As String = Nothing
            If IP_Cloud = m_csLocalIP Then  ' ภาคนอก
                mapPicAddress = m_csLocalIP
            Else
                mapPicAddress = IP_Cloud
            End If

            ClearCharArr(netAddress.struPictureSever.szIP)
            mapPicAddress.CopyTo(0, netAddress.struPictureSever.szIP, 0, mapPicAddress.Length)
            netAddress.struPictureSever.wPort = 10003
        End If

        ' The string covers all 128 characters. After conversion to ANSI, IsNULLAddress stops at
        ' the first NUL, so trailing padding does not count as address text.
        Dim alarmIp As New String(netAddress.struTCPAlarmSever.szIP, 0, 128)
        Dim pChar As IntPtr = Marshal.StringToHGlobalAnsi(alarmIp)
        If IsNULLAddress(pChar) Then ' device register, server map address is null, use the default address if mapping failed or server is internal net

            Dim tempAddress As String = m_csLocalIP
            Buffer.BlockCopy(tempAddress.ToCharArray(), 0, netAddress.struTCPAlarmSever.szIP, 0, tempAddress.Length)
        End If
        Marshal.FreeHGlobal(pChar)
        alarmIp = New String(netAddress.struUDPAlarmSever.szIP, 0, 128)
        pChar = Marshal.StringToHGlobalAnsi(alarmIp)
        If IsNULLAddress(pChar) Then ' device register, server map address is null, use the default address if mapping failed or server is internal net
            Dim tempAddress As String = m_csLocalIP
            Buffer.BlockCopy(tempAddress.ToCharArray(), 0, netAddress.struUDPAlarmSever.szIP, 0, tempAddress.Length)
        End If
        Marshal.FreeHGlobal(pChar)
        ' Writes the adjusted reply back into the caller's buffer.
        Marshal.StructureToPtr(netAddress, pOutValue, False)


    End Sub
    ''' <summary>
    ''' Supplies the stream server address. In local mode pOutValue is pointed at a new ANSI copy of
    ''' the local IP. In cloud mode the cloud IP is written into the existing buffer and the port is
    ''' set to 8000. An empty result falls back to the local IP.
    ''' </summary>
    Private Sub GetStreamAddress(ByRef pOutValue As IntPtr, dwOutLen As Integer, ByRef pSubValue As Integer, dwSubLen As Integer, iMapType As Integer, ByRef doc As XmlDocument)

        Dim tempAddress As String = Nothing
        If -1 = iMapType OrElse 0 = iMapType Then

            pOutValue = Marshal.StringToHGlobalAnsi(m_csLocalIP)
        Else
            If IP_Cloud = m_csLocalIP Then  ' ภาคนอก
                tempAddress = m_csLocalIP
            Else
                tempAddress = IP_Cloud
            End If

            Dim chTempAddress As Char() = New Char(tempAddress.Length * Marshal.SizeOf(GetType(Char)) + 1 - 1) {} '1 Char=2 byte
            Buffer.BlockCopy(tempAddress.ToCharArray(), 0, chTempAddress, 0, chTempAddress.Length)
            Marshal.Copy(chTempAddress, 0, pOutValue, chTempAddress.Length)
            pSubValue = 8000

        End If

        If IsNULLAddress(pOutValue) Then ' device register, server map address is null, use the default address if mapping failed or user doesn't configure
            '#USE_SS
            Dim chRegAddress As Char() = New Char(m_csLocalIP.Length * Marshal.SizeOf(GetType(Char)) + 1 - 1) {}
            '#USE_SS
            Buffer.BlockCopy(m_csLocalIP.ToCharArray(), 0, chRegAddress, 0, m_csLocalIP.Length)
            '#USE_SS
            Marshal.Copy(chRegAddress, 0, pOutValue, chRegAddress.Length)
            '#USE_CMS_STream_Address
        End If
    End Sub
    ''' <summary>
    ''' Same scheme as GetStreamAddress for the audio server, but with port 7500 in cloud mode.
    ''' </summary>
    Private Sub GetAudioAddress(ByRef pOutValue As IntPtr, dwOutLen As Integer, ByRef pSubValue As Integer, dwSubLen As Integer, iMapType As Integer, ByRef doc As XmlDocument)

        Dim tempAddress As String = Nothing
        If -1 = iMapType OrElse 0 = iMapType Then

            pOutValue = Marshal.StringToHGlobalAnsi(m_csLocalIP)
        Else
            If IP_Cloud = m_csLocalIP Then  ' ภาคนอก
                tempAddress = m_csLocalIP
            Else
                tempAddress = IP_Cloud
            End If
            Dim chTempAddress As Char() = New Char(tempAddress.Length * Marshal.SizeOf(GetType(Char)) + 1 - 1) {}
            Buffer.BlockCopy(tempAddress.ToCharArray(), 0, chTempAddress, 0, chTempAddress.Length)
            Marshal.Copy(chTempAddress, 0, pOutValue, chTempAddress.Length)
            pSubValue = 7500
        End If
        If IsNULLAddress(pOutValue) Then ' device register, server map address is null, use the default address if mapping failed or user doesn't configure
            tempAddress = m_csLocalIP
            Dim chRegAddress As Char() = New Char(tempAddress.Length * Marshal.SizeOf(GetType(Char)) + 1 - 1) {}
            Buffer.BlockCopy(tempAddress.ToCharArray(), 0, chRegAddress, 0, tempAddress.Length)
            Marshal.Copy(chRegAddress, 0, pOutValue, chRegAddress.Length)
        End If

    End Sub

    ''' <summary>
    ''' Supplies the DAS address. Both modes point pOutValue at a newly allocated ANSI copy of the
    ''' chosen IP. In cloud mode pSubValue becomes Port_server; in local mode it is left as passed.
    ''' </summary>
    Private Sub GetDasAddress(ByRef pOutValue As IntPtr, dwOutLen As Integer, ByRef pSubValue As Integer, dwSubLen As Integer, iMapType As Integer, ByRef doc As XmlDocument)

        Dim tempAddress As String = Nothing
        If -1 = iMapType OrElse 0 = iMapType Then

            pOutValue = Marshal.StringToHGlobalAnsi(m_csLocalIP)
        Else
            If IP_Cloud = m_csLocalIP Then  ' ภาคนอก
                tempAddress = m_csLocalIP
            Else
                tempAddress = IP_Cloud
            End If
            pOutValue = Marshal.StringToHGlobalAnsi(tempAddress)
            ' CInt throws if Port_server is not numeric.
            pSubValue = CInt(Port_server)

        End If
        If IsNULLAddress(pOutValue) Then ' device register, server map address is null, use the default address if mapping failed or user doesn't configure
            tempAddress = m_csLocalIP
            Dim chRegAddress As Char() = New Char(tempAddress.Length * Marshal.SizeOf(GetType(Char)) + 1 - 1) {}
            Buffer.BlockCopy(tempAddress.ToCharArray(), 0, chRegAddress, 0, tempAddress.Length)
            Marshal.Copy(chRegAddress, 0, pOutValue, chRegAddress.Length)
        End If

    End Sub
    ''' <summary>
    ''' Supplies the picture server address by writing ANSI bytes into the buffer pOutValue points
    ''' at. The local IP is used in local mode; in cloud mode the cloud IP is used and the port is
    ''' set to 10003.
    ''' </summary>
    Private Sub GetPicServerAddress(ByRef pOutValue As IntPtr, dwOutLen As Integer, ByRef pSubValue As Integer, dwSubLen As Integer, iMapType As Integer, ByRef doc As XmlDocument)

        If -1 = iMapType OrElse 0 = iMapType Then

            Dim tempAddress As String = m_csLocalIP
            Dim chRegAddress As Byte() = New Byte(tempAddress.Length - 1) {}
            ' StrTobyte swaps in the encoded array by reference. For an all-ASCII IP its length
            ' equals the string length, so the copy count stays the same.
            StrTobyte(chRegAddress, tempAddress)
            Marshal.Copy(chRegAddress, 0, pOutValue, chRegAddress.Length)

        Else

            Dim tempAddress As String = Nothing
            If (IP_Cloud = m_csLocalIP) Then     '‡≈Õ°‡Õ“®“°§”‡ªí∑’‡ièπ ¿“¬„π‡ªìπ ÿ¢ÿ¡«‘∑
                tempAddress = m_csLocalIP
            Else
                tempAddress = IP_Cloud
            End If
            Dim chTempAddress As Byte() = New Byte(tempAddress.Length - 1) {}
            StrTobyte(chTempAddress, tempAddress)
            Marshal.Copy(chTempAddress, 0, pOutValue, tempAddress.Length)
            pSubValue = 10003
        End If
        If IsNULLAddress(pOutValue) Then ' device register, server map address is null, use the default address if mapping failed or user doesn't configure
            Dim tempAddress As String = m_csLocalIP
            Dim chRegAddress As Byte() = New Byte(tempAddress.Length - 1) {}
            StrTobyte(chRegAddress, tempAddress)
            Marshal.Copy(chRegAddress, 0, pOutValue, chRegAddress.Length)
        End If

    End Sub
    ''' <summary>
    ''' Replaces des with the ANSI bytes of source. For an empty source, des keeps the array the
    ''' caller passed.
    ''' </summary>
    Private Sub StrTobyte(ByRef des As Byte(), source As String)

        If 0 >= source.Length Then
            Return
        End If
        des = Encoding.Default.GetBytes(source)

    End Sub

#Region "EHome Alarm"


    ''' <summary>
    ''' 0 until InitParam (7334) or InitParamCloud (8899) sets it.
    ''' </summary>
    Public m_wAlarmServerMqttPort As UShort = 0
    ''' <summary>
    ''' Set to the picture server IP and port by InitParam or InitParamCloud.
    ''' </summary>
    Private PicServerip As String = Nothing
    Public PicServerPort As Integer = 0
    Private m_byStreamSecureAccessType As Byte

    Public Delegate Function rmMsgCallBack(ByVal lHandle As Long, ByRef pAlarmMsg As HCEHomeAlarm.NET_EHOME_ALARM_MSG, ByVal pUser As IntPtr) As Boolean

    ''' <summary>
    ''' When False, which is the default, every device that registers is accepted and every alarm is
    ''' processed.
    ''' </summary>
    Public m_bUseAccessList As Boolean = False
    ''' <summary>
    ''' One access-list entry: a 12-byte serial and a 32-byte identify code, marshalled as inline
    ''' fixed arrays.
    ''' </summary>
    Public Structure ACCESS_DEVICE_INFO
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.U1)>
        Public sSerialNumber As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.U1)>
        Public sIdentifyCode As Byte()
    End Structure
    ''' <summary>
    ''' Shared by all instances with 64 slots. A slot whose serial array is still Nothing never
    ''' matches, because IsSameSerial rejects missing buffers.
    ''' </summary>
    Public Shared m_stAccessDeviceList(64 - 1) As ACCESS_DEVICE_INFO
    Private AlarmMsgCallBack_Func As HCEHomeAlarm.EHomeMsgCallBack = Nothing

    ''' <summary>
    ''' Hold the alarm callback delegates so native code can keep calling them.
    ''' </summary>
    Public ptrTcpAlarm As HCEHomeAlarm.EHomeMsgCallBack = Nothing
    Public ptrMqtt As HCEHomeAlarm.EHomeMsgCallBack = Nothing

    'end set secure for alarm 3000/3001, 9-16-2011
    Public m_lUdpAlarmHandle As Integer
    ''' <summary>
    ''' Handle of the MQTT alarm listener; EHome_Closing stops it.
    ''' </summary>
    Public m_lEhome50AlarmHandle As Integer


    Public m_lAlarmHandle As Integer

    Private m_logListHandle As IntPtr

    '#USE_FB
    '3002,3005
    Private SSMsgCallBack As HCEHomeSS.EHomeSSMsgCallBack = Nothing

    Private StroageCallBack As HCEHomeSS.EHomeSSStorageCallBack = Nothing

    Dim ptrSSMsgCallBack As HCEHomeSS.EHomeSSMsgCallBack = Nothing

    Dim ptrStroageCallBack As HCEHomeSS.EHomeSSStorageCallBack = Nothing
    ''' <summary>
    ''' Stays -1 until the storage listener starts successfully.
    ''' </summary>
    Public m_lSSHandle As Integer = -1
    Public m_bHttps As Boolean = False

    '#USE_SS
    Public Function AlarmMsgCallBack(ByVal iHandle As Integer, pAlarmMsg As IntPtr, pUser As IntPtr) As Boolean

        ' Alarm callback for the UDP and MQTT listeners. It returns True only for access-control
        ' alarms it processed. It returns False for devices not on an active access list. Other
        ' alarm types and any exception end with the function's default value, False.
        Try

            Dim struAlarmMsg As New HCEHomeAlarm.NET_EHOME_ALARM_MSG()
            struAlarmMsg.sSerialNumber = New Byte(12 - 1) {}
            struAlarmMsg.byRes = New Byte(20 - 1) {}
            ' PtrToStructure replaces the whole structure, including the arrays allocated just
            ' above.
            struAlarmMsg = CType(Marshal.PtrToStructure(pAlarmMsg, GetType(HCEHomeAlarm.NET_EHOME_ALARM_MSG)), HCEHomeAlarm.NET_EHOME_ALARM_MSG)

            If m_bUseAccessList Then
                ' Alarms from devices not on an enabled access list are dropped.
                If Not IsInAccessDeviceList(struAlarmMsg.sSerialNumber) Then  ' check device validity
                    Return False
                    ' invalid device
                End If
            End If

            If struAlarmMsg.dwAlarmType = EHOME_ALARM_ACS Then
                ' Hands the raw XML buffer and its length to the event logger, with the type map,
                ' host form and this service instance.
                InsertEventLog.ProcessEhomeAlarmACS(struAlarmMsg.pXmlBuf, struAlarmMsg.dwXmlBufLen, TypeMap_, Main, Me)
                Return True

            End If

        Catch ex As Exception
        End Try

    End Function
    Public Sub ProcessAlarmData(ByVal dwAlarmType As Integer, ByVal pStru As IntPtr, ByVal dwStruLen As Integer, ByRef pXml As IntPtr, ByVal dwXmlLen As Integer, pUrl As IntPtr, dwUrlLen As Integer)
        '3. access control
        If pUrl <> IntPtr.Zero Then
            dwAlarmType = EHOME_ISAPI_ALARM
        End If
        Select Case dwAlarmType
            Case EHOME_ALARM_ACS
                Exit Select
            Case EHOME_ALARM_FACETEMP

                Exit Select
        End Select
    End Sub
    Public Sub ProcessEhomeAlarmAcs(ByRef pXml As IntPtr, ByVal dwXmlLen As Integer)
    End Sub

    ''' <summary>
    ''' Linear search of all 64 slots. A Nothing serial matches nothing.
    ''' </summary>
    Public Function IsInAccessDeviceList(ByVal pSerialNumber As Byte()) As Boolean
        If pSerialNumber Is Nothing Then
            Return False
        End If
        Dim i As Integer
        For i = 0 To 64 - 1
            ' compare char array
            If IsSameSerial(pSerialNumber, m_stAccessDeviceList(i).sSerialNumber) Then
                Return True
            End If

        Next i
        Return False
    End Function
    ''' <summary>
    ''' Compares two NUL-padded character buffers by their text, so buffers of different sizes
    ''' holding the same serial match. A missing buffer matches nothing.
    ''' </summary>
    Private Shared Function IsSameSerial(ByVal a As Byte(), ByVal b As Byte()) As Boolean
        Return a IsNot Nothing AndAlso b IsNot Nothing AndAlso Encoding.Default.GetString(a).TrimEnd(Chr(0)) = Encoding.Default.GetString(b).TrimEnd(Chr(0))
    End Function
    ''' <summary>
    ''' Storage callback for uploaded files. A missing name, null buffer or zero length returns
    ''' False. Otherwise the file is saved through Face_ and the callback returns True. An exception
    ''' returns the default, False.
    ''' </summary>
    Public Function SS_Storage_Callback(ByVal iHandle As Integer, ByVal pFileName As IntPtr, ByVal pFileBuf As IntPtr, ByVal dwFileLen As Integer, ByVal pFilepath As IntPtr, ByVal pUser As IntPtr) As Boolean

        Try

            ' A null pointer gives Nothing. In Visual Basic, Nothing equals "" under =, so it is
            ' also rejected below.
            Dim FileName As String = Marshal.PtrToStringAnsi(pFileName)

            If "" = FileName OrElse IntPtr.Zero = pFileBuf OrElse 0 = dwFileLen Then

                Return False
            Else
                Face_.FaceSaveToCom(FileName, pFileBuf, dwFileLen, pFilepath, Main)
                Return True
            End If

        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Shuts the SDK modules down in order. The AMS address is reset first, then each alarm
    ''' listener is stopped before the alarm module is finalised. The CMS listener is stopped before
    ''' CMS is finalised, and the storage server, if enabled, is stopped last.
    ''' </summary>
    Public Sub EHome_Closing()
        Dim struAmsAddr As HCEHomePublic.NET_EHOME_AMS_ADDRESS = New HCEHomePublic.NET_EHOME_AMS_ADDRESS()

        struAmsAddr.dwSize = Marshal.SizeOf(struAmsAddr)
        ' byEnable is given the value 2, unlike the 0 or 1 set at start-up.
        struAmsAddr.byEnable = 2      '•‘≈ ˙ß∏ÈÕ¡Núße└““æª≠µ‘‡—°¬¿“æ
        Dim ptrAms As IntPtr = Marshal.AllocHGlobal(struAmsAddr.dwSize)

        Marshal.StructureToPtr(struAmsAddr, ptrAms, False)

        ' Set Message Envelope :NET_EHOME_AMS_ADDRESS
        HCEHomeCMS.NET_ECMS_SetSDKLocalCfg(HCEHomePublic.NET_EHOME_LOCAL_CFG_TYPE.AMS_ADDRESS, ptrAms)
        Marshal.FreeHGlobal(ptrAms)

        HCEHomeAlarm.NET_EALARM_StopListen(m_lUdpAlarmHandle)


        HCEHomeAlarm.NET_EALARM_StopListen(m_lAlarmHandle)

        HCEHomeAlarm.NET_EALARM_StopListen(m_lEhome50AlarmHandle)
        HCEHomeAlarm.NET_EALARM_Fini()

        HCEHomeCMS.NET_ECMS_StopListen(0)

        HCEHomeCMS.NET_ECMS_Fini()
        If g_bSS_Enable Then

            ' Matches InitLibNew, which starts the storage server only when g_bSS_Enable is True.
            HCEHomeSS.NET_ESS_StopListen(m_lSSHandle)
            HCEHomeSS.NET_ESS_Fini()

        End If


    End Sub
#End Region
End Class
