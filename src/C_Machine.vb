''' <summary>
''' Manages one device session per IP address. It loads the port, credentials and machine id from
''' the ZFM_Machine table, logs in through CHCNetSDK, and caches the connected instance in the
''' shared Mem dictionary, keyed by IP. Init_SDK is the entry point: it reuses a cached instance
''' that still holds a user id; otherwise it logs in, reads the machine's latest event-log time,
''' stamps Last_Time, registers itself in Mem and sends a count-time request through C_XML. An
''' m_iUserID of -1 means no session. Both Logout and the login callback write it. The constructor
''' must run before Init_SDK, because it creates Mem.
''' </summary>
Public Class C_Machine
    Private LoginCallBackFlag As Boolean = False
    Private m_struDeviceInfo As CHCNetSDK.NET_DVR_DEVICEINFO_V30
    Private AysnLoginFlag As Boolean = False
    ''' <summary>
    ''' A value of -1 means not logged in. Init_SDK reuses a cached instance only when this is 0 or
    ''' greater.
    ''' </summary>
    Public m_iUserID As Integer = -1
    Public m_AysnLoginResult As UInteger = 0
    Public IP_, UserName, Password, Port, SerialNumber As String
    Public ckActive_Time As Date, LastTime As Date = Now, LastTimeEvenlog As Date = Now, ConnecTime As Date = Now, LastTime_Reload As Date
    Public MachID As String = ""
    Public SN_Code As String = ""
    ''' <summary>
    ''' This dictionary is shared by every instance and keyed by the IP string.
    ''' </summary>
    Public Shared Mem As Dictionary(Of String, C_Machine)
    Private Main As Mainserver
    Public FilePath_SdkLog As [String] = "C:\SdkLog\"
    Private ds_ As New DataSet
    Private da_ As New Mydata(adoConn, "", "")
    Sub getDataIP(IP As String)
        Try
            ' On the first call the table does not exist yet, so Clear fails and the error is
            ' swallowed.
            ds_.Tables("ZFM_Machine").Clear()
        Catch ex As Exception

        End Try

        ' Quotes are doubled so the IP stays inside the SQL literal. If no row matches, Port,
        ' UserName, Password and MachID keep their previous values.
        sqlStr = "SELECT * FROM ZFM_Machine Where IPAddress='" & Replace(IP, "'", "''") & "'"
        da_.GetDataset(ds_, sqlStr, "ZFM_Machine", False)
        If ds_.Tables("ZFM_Machine").Rows.Count > 0 Then
            ' Appending "" turns a DBNull field into an empty string.
            Port = ds_.Tables("ZFM_Machine").Rows(0).Item("Port") & ""
            UserName = ds_.Tables("ZFM_Machine").Rows(0).Item("UserName") & ""
            Password = ds_.Tables("ZFM_Machine").Rows(0).Item("PWD") & ""
            MachID = ds_.Tables("ZFM_Machine").Rows(0).Item("MachID") & ""
        End If
    End Sub
    Sub New(xMain As Mainserver)
        Main = xMain
        If Mem Is Nothing Then
            Mem = New Dictionary(Of String, C_Machine)
        End If
    End Sub

    ''' <summary>
    ''' The result is either the cached live instance or Me. Me holds a session only if its
    ''' m_iUserID is 0 or more on return, so callers must check that field.
    ''' </summary>
    Function Init_SDK(IP As String) As C_Machine

        ' Initialize the SDK
        If Mem.ContainsKey(IP) Then
            Dim lMachine As C_Machine = Mem.Item(IP)
            If lMachine.m_iUserID >= 0 Then
                Return lMachine
            Else
                ' The stale entry is dropped so that the later Mem.Add does not fail on a
                ' duplicate key.
                Mem.Remove(IP)
            End If
        End If
        IP_ = IP
        getDataIP(IP)
        m_iUserID = -1

        Dim bInitOk As Boolean = CHCNetSDK.NET_DVR_Init()

        If bInitOk = False Then
            Main.WriteText_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & " NET_DVR_Init error!")
            ' On this path Me comes back with m_iUserID still -1.
            Return Me
        End If
        ' Save SDK log
        CHCNetSDK.NET_DVR_SetLogToFile(3, FilePath_SdkLog, True)

        ' Initialize the login status flag
        LoginCallBackFlag = False
        m_struDeviceInfo = New CHCNetSDK.NET_DVR_DEVICEINFO_V30

        Dim struDeviceInfo As New CHCNetSDK.NET_DVR_DEVICEINFO_V30
        ' The byte arrays are preallocated to the fixed lengths the SDK structures use.
        struDeviceInfo.sSerialNumber = New Byte(47) {}
        Dim NetCfg As New CHCNetSDK.NET_DVR_NETCFG_V50
        NetCfg.Init()
        Dim DeviceConfig As New CHCNetSDK.NET_DVR_DEVICECFG_V40
        DeviceConfig.sDVRName = New Byte(31) {}
        DeviceConfig.sSerialNumber = New Byte(47) {}
        DeviceConfig.byDevTypeName = New Byte(23) {}

        Dim lUserID As Integer = -1
        Dim struLoginInfo As New CHCNetSDK.NET_DVR_USER_LOGIN_INFO
        Dim struDeviceInfoV40 As New CHCNetSDK.NET_DVR_DEVICEINFO_V40
        struDeviceInfoV40.struDeviceV30.sSerialNumber = New Byte(47) {}
        Dim Error_ As UInteger = 0
        lUserID = -1
        ' Login parameters, including the device address, username, password, etc.
        ' //Login mode, login by the private SDK. 0 - TCP, 1 - UDP, 2 - multicast, 3 - RTSP; login via the Hikvision private protocol, while RTSP mainly gets the Hikvision private stream via the standard protocol and can be used as D1 to transmit services.
        struLoginInfo.bUseAsynLogin = AysnLoginFlag       ' //Synchronous login if false, Asynchronous login if true 
        struLoginInfo.cbLoginResult = AddressOf AsynLoginMsgCallback
        struLoginInfo.byLoginMode = 2
        struLoginInfo.sDeviceAddress = IP
        struLoginInfo.sUserName = UserName
        struLoginInfo.sPassword = Password
        ' If Port is empty, non-numeric or above 65535, TryParse fails and wPort is left at 0.
        UInt16.TryParse(Port, struLoginInfo.wPort)

        ' Login through the NET_DVR_Login_V40 interface
        lUserID = CHCNetSDK.NET_DVR_Login_V40(struLoginInfo, struDeviceInfoV40)

        If lUserID < 0 Then
            Dim iErrCode As UInteger = CHCNetSDK.NET_DVR_GetLastError()
            Main.WriteText_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & " NET_DVR_Login_V40 [" & IP & "]")

            If iErrCode = CHCNetSDK.NET_DVR_PASSWORD_ERROR Then
                Main.WriteError_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & " user name or password error!")
                ' The retry count is reported only when the device says it supports locking.
                If 1 = struDeviceInfoV40.bySupportLock Then
                    'Output the number of remaining error login attempts
                    Dim output As String = String.Format("Left {0} try opportunity", struDeviceInfoV40.byRetryLoginTime)
                    Main.WriteError_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & output)
                End If
            ElseIf iErrCode = CHCNetSDK.NET_DVR_USER_LOCKED Then
                If 1 = struDeviceInfoV40.bySupportLock Then
                    ' Output remaining lock time
                    Dim output As String = String.Format("user is locked, the remaining lock time is {0}", struDeviceInfoV40.dwSurplusLockTime)
                    Main.WriteError_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & output)
                End If
            Else
                Main.WriteError_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & " net error or dvr is busy!")
            End If
            Return Me
        End If

        'Check whether to set the default password
        If 1 = struDeviceInfoV40.byPasswordLevel Then
            Main.WriteError_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & " default password, please change the password")
        ElseIf 3 = struDeviceInfoV40.byPasswordLevel Then
            Main.WriteError_To_Listbox(IP & "-->C_Machine|Init_SDK:" & Format(Now, "dd-MMM-yyy HH:mm ") & " risk password, please change the password")
        End If

        struDeviceInfo = struDeviceInfoV40.struDeviceV30
        m_iUserID = lUserID


        struDeviceInfo = struDeviceInfoV40.struDeviceV30
        ' The serial number bytes are zero-padded, so the trailing null characters are trimmed
        ' off.
        SerialNumber = System.Text.Encoding.UTF8.GetString(struDeviceInfo.sSerialNumber).TrimEnd(vbNullChar)

        'load timelast
        Try
            Try
                ds_.Tables("LastTime").Clear()
            Catch ex As Exception

            End Try

            ' MachID is inserted without quotes. If it is empty the query fails, and the outer
            ' Catch falls back to one year ago.
            sqlStr = "select top 1 [TimeInout] from [dbo].[ZFP_Evenlog] Where  [MachID]=" & MachID & " order by [TimeInout] desc"
            da_.GetDataset(ds_, sqlStr, "LastTime", False)
            If ds_.Tables("LastTime").Rows.Count > 0 Then
                LastTimeEvenlog = CDate(ds_.Tables("LastTime").Rows(0).Item("TimeInout"))
                ' The stored time is moved back seven hours. If there are no events, one year
                ' before now is used.
                LastTimeEvenlog = LastTimeEvenlog.AddHours(-7)
            Else
                LastTimeEvenlog = Now.AddYears(-1)
            End If
        Catch ex As Exception
            LastTimeEvenlog = Now.AddYears(-1)
        End Try
        LastTime = Now
        Dim cn As New connExecute(0)
        Try
            cn.Open()
            ' A failed update is ignored, and Finally always closes the connection.
            cn.sqlStr = "update ZFM_Machine set Last_Time = getdate()  Where MachID=" & MachID
            cn.cmdConnection()
            cn.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            cn.Close()
        End Try
        ' Reloads are staggered at 360 minutes plus 5 per instance. For example, with 2 machines
        ' already cached: 360 + 3 × 5 = 375 minutes from now.
        LastTime_Reload = Now.AddMinutes(360 + ((Mem.Count + 1) * 5))

        ' The instance is registered only after a successful login. An IP that is already cached
        ' with a live session returned earlier, so it never reaches this line.
        Mem.Add(IP, Me)
        Main.WriteError_To_Listbox(IP & "-->connect")
        Try
            Dim ckxml As New C_XML(Main)
            ckxml.m_lUserID = m_iUserID
            ' CDbl throws on an empty or non-numeric MachID. The Catch swallows it, so the connect
            ' message has already been logged.
            ckxml.MachID = CDbl(MachID)
            ckxml.IP = IP
            ckxml.SendXML_CountTime("")
        Catch ex As Exception

        End Try
        Return Me
    End Function

    ''' <summary>
    ''' The device info is kept only when dwResult is 1. The result code and the user id are
    ''' recorded in every case, and the flag is then set.
    ''' </summary>
    Public Sub AsynLoginMsgCallback(lUserID As Integer, dwResult As UInteger, ByRef lpDeviceInfo As CHCNetSDK.NET_DVR_DEVICEINFO_V30, pUser As IntPtr)
        If dwResult = 1 Then
            ' device info
            m_struDeviceInfo = lpDeviceInfo
        End If

        m_AysnLoginResult = dwResult
        ' user id after successful login
        m_iUserID = lUserID

        LoginCallBackFlag = True
    End Sub
    Public Sub Logout()
        ' Logout leaves the entry in Mem. A later Init_SDK sees m_iUserID as -1 and removes it.
        If False = CHCNetSDK.NET_DVR_Logout_V30(m_iUserID) Then
            Main.WriteError_To_Listbox(IP_ & "-->Logout Failed")
        Else
            Main.WriteError_To_Listbox(IP_ & "-->Logout")
        End If
        ' The id is reset even when the SDK logout fails.
        m_iUserID = -1
    End Sub
End Class
