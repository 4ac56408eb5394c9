' Pulls access-control event records from a device for a time window over the SDK's remote-config
' channel and writes them in batches to two SQL Server tables. get_log fills the search condition
' and starts the transfer. The SDK callback copies each record into unmanaged memory and posts it,
' along with a finish notice, to this object's window, so DefWndProc handles them in posting order
' on the window's thread. Each record passes through AddAcsEventToList, which turns it into
' parameterised VALUES rows held in StringBuilders and parameter lists. Save_attLog and
' Save_Evenlog flush those buffers after every 200 records and again at the finish, while the
' duplicate-check tables and the latest event time live in fields shared by all these steps.
Imports SellaVex.CHCNetSDK
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Globalization
Imports System.Threading

Public Class C_GetLog
    Public DeviceIP As String = Nothing
    Public m_lUserID As Integer = 0
    Public m_iDeviceIndex As Integer = 0
    ''' <summary>
    ''' Search condition handed to the SDK. get_log sets its fields on each call and then copies the
    ''' struct into unmanaged memory.
    ''' </summary>
    Public m_struAcsEventCond As NET_DVR_ACS_EVENT_COND = New NET_DVR_ACS_EVENT_COND()
    Public MinorType As String = Nothing
    Public MajorType As String = Nothing
    Public m_lLogNum As Integer = 0
    Dim m_lGetAcsEvent As Integer = 0
    ''' <summary>
    ''' Holding the delegate in a field keeps it reachable while the SDK still calls it. A delegate
    ''' referenced only by a local could be garbage-collected during the transfer.
    ''' </summary>
    Dim g_fGetAcsEventCallback As RemoteConfigCallback = Nothing
    Public dataDS As New DataSet
    Public dateTimeStart As DateTime
    Public dateTimeEnd As DateTime

    Dim sb As StringBuilder ' dung de insert csdl
    Dim sb_Evenlog As StringBuilder ' dung de insert csdl
    Dim sb_Params As New List(Of Object)
    Dim sb_EvenlogParams As New List(Of Object)
    Private Main As Mainserver
    Public MachID As Double
    Public IP As String
    Private Machine As C_Machine
    Private Ck_CountData As Integer
    ''' <summary>
    ''' Number of records per batch. At 200, the attendance insert carries at most 200 × 8 = 1600
    ''' parameters and the event insert 800, both below SQL Server's limit of 2100 parameters per
    ''' command.
    ''' </summary>
    Private CountMax As Integer = 200
    Dim type_Map As New TypeMap()

    Dim EnrollNumber As String
    Dim workcode As String
    Dim verifymode As Integer = 0
    Dim status As String = ""
    Dim CountAtLog As Integer = 0

    Private T_Timeinout As String
    Private T_TimeEventLog As String
    Dim strTemperature As String = ""
    ''' <summary>
    ''' Keys of event-log rows already buffered by this instance. get_log never clears them, so a
    ''' repeated fetch skips rows it has queued before.
    ''' </summary>
    Dim ckEventLog As New Hashtable
    ''' <summary>
    ''' Latest event time seen so far, formatted as yyyy-MM-dd HH:mm:ss. Save_Evenlog parses it into
    ''' Machine.LastTimeEvenlog.
    ''' </summary>
    Dim ckEvenlogTime As String = ""
    ''' <summary>
    ''' Same role as ckEventLog but for attendance rows, whose key uses the minute-truncated time.
    ''' </summary>
    Dim ckLogTimeinout As New Hashtable
    Private EmployeeID As String
    Public CIEn As New CultureInfo("en-US")

    Public ErrorFile As String = ""

    Public Sub New(ByVal xMain As Mainserver, ByVal CMachine As C_Machine)
        Main = xMain
        Machine = CMachine
    End Sub
    Public Sub End_()
        Main.WriteError_To_Listbox("End")

    End Sub
    ''' <summary>
    ''' Starts an asynchronous fetch of all events between TS and TE and returns once the SDK has
    ''' answered the start request. Records then arrive through ProcessGetAcsEventCallback and
    ''' DefWndProc. The buffers and batch counter are reset here, so rows of an earlier fetch that
    ''' were not yet flushed are dropped.
    ''' </summary>
    Public Sub get_log(ByVal TS As DateTime, ByVal TE As DateTime)
        Main.WriteError_To_Listbox(IP + "-->C_GetLog  " + Format(TS, "dd-MMM-yyy HH:mm ") + " " + Format(TE, "dd-MMM-yyy HH:mm "))

        'Thiết lap khóang cách thời gian lấy data
        m_struAcsEventCond.dwSize = CType(Marshal.SizeOf(m_struAcsEventCond), UInt32)
        MajorType = "Event"
        ' Major and minor values of 0 request every event type. MajorType and MinorType are only
        ' labels on this object and are not part of the struct.
        m_struAcsEventCond.dwMajor = 0
        MinorType = "All"
        m_struAcsEventCond.dwMinor = 0
        m_struAcsEventCond.struStartTime.dwYear = TS.Year
        m_struAcsEventCond.struStartTime.dwMonth = TS.Month
        m_struAcsEventCond.struStartTime.dwDay = TS.Day
        m_struAcsEventCond.struStartTime.dwHour = TS.Hour
        m_struAcsEventCond.struStartTime.dwMinute = TS.Minute
        m_struAcsEventCond.struStartTime.dwSecond = TS.Second

        m_struAcsEventCond.struEndTime.dwYear = TE.Year
        m_struAcsEventCond.struEndTime.dwMonth = TE.Month
        m_struAcsEventCond.struEndTime.dwDay = TE.Day
        m_struAcsEventCond.struEndTime.dwHour = TE.Hour
        m_struAcsEventCond.struEndTime.dwMinute = TE.Minute
        m_struAcsEventCond.struEndTime.dwSecond = TE.Second
        m_struAcsEventCond.byPicEnable = 0
        m_struAcsEventCond.dwBeginSerialNo = UInt32.Parse("0")
        m_struAcsEventCond.dwEndSerialNo = UInt32.Parse("0")
        m_struAcsEventCond.dwIOTChannelNo = UInt32.Parse("0")
        m_struAcsEventCond.wInductiveEventType = 1

        m_struAcsEventCond.bySearchType = 0
        m_struAcsEventCond.szMonitorID = ""
        m_struAcsEventCond.byTimeType = 0

        m_lLogNum = 0
        Dim dwCondSize = Marshal.SizeOf(m_struAcsEventCond)

        ' The SDK reads the condition from unmanaged memory, so the struct is copied into a
        ' buffer. That buffer is freed at the end of this method, after the start call has
        ' returned.
        Dim ptr As IntPtr = Marshal.AllocHGlobal(dwCondSize)
        Marshal.StructureToPtr(m_struAcsEventCond, ptr, False)

        sb = New StringBuilder()
        sb_Evenlog = New StringBuilder()
        sb_Params = New List(Of Object)
        sb_EvenlogParams = New List(Of Object)
        Ck_CountData = 0
        Try

            ' Me.Handle is passed as user data, so the callback receives this window's handle and
            ' can post each record back to it.
            g_fGetAcsEventCallback = New RemoteConfigCallback(AddressOf ProcessGetAcsEventCallback)
            m_lGetAcsEvent = NET_DVR_StartRemoteConfig(m_lUserID, NET_DVR_GET_ACS_EVENT, ptr, dwCondSize, g_fGetAcsEventCallback, Me.Handle)

            Main.WriteText_To_Listbox(IP + " m_lGetAcsEvent " & m_lGetAcsEvent)
            ' A non-negative handle means the fetch started, and only then is the machine's
            ' last-contact time stamped in memory and in ZFM_Machine. A failed database update is
            ' swallowed and does not stop the fetch.
            If m_lGetAcsEvent >= 0 Then
                Machine.LastTime = Now
                Dim con1 As New connExecute(0)
                Try
                    con1.Open()
                    con1.sqlStr = "update ZFM_Machine set Last_Time = getdate()  Where MachID=" & Machine.MachID
                    con1.cmdConnection()
                    con1.ExecuteNonQuery()
                Catch ex As Exception
                Finally
                    con1.Close()
                End Try
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|get_data:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
            ' Counts failed starts in the shared CkCountRestart counter.
            CkCountRestart = CkCountRestart + 1

        End Try
        Marshal.FreeHGlobal(ptr)
    End Sub

    ''' <summary>
    ''' Runs on the window's thread, so posted records are handled one at a time in the order the
    ''' callback posted them. Message 1003 is posted after the last record, so it is handled after
    ''' all of them.
    ''' </summary>
    Protected Overrides Sub DefWndProc(ByRef m As Message)
        Select Case m.Msg
            Case 1002
                ' WParam holds the address of the copy the callback allocated. This handler takes
                ' ownership of that memory and frees it once the struct has been read back.
                Dim pEventCfgAddr As IntPtr = New IntPtr(m.WParam.ToInt32())
                Dim struEventCfg As New NET_DVR_ACS_EVENT_CFG()
                struEventCfg = CType(Marshal.PtrToStructure(pEventCfgAddr, GetType(NET_DVR_ACS_EVENT_CFG)), NET_DVR_ACS_EVENT_CFG)

                Marshal.FreeHGlobal(pEventCfgAddr)


                AddAcsEventToList(struEventCfg)
                ' ckActive_Time is refreshed on each record and set to Nothing when the finish
                ' message arrives.
                Machine.ckActive_Time = Now
            Case 1003
                ' Flushes the rows left after the last full batch and then closes the SDK session.
                Save_attLog()
                Save_Evenlog()
                GetAcsEventFinish()
                Machine.ckActive_Time = Nothing
            Case Else
                MyBase.DefWndProc(m)
                Exit Select
        End Select
    End Sub


    ''' <summary>
    ''' Stops the remote-config session and stores -1 as the handle, resetting the record count.
    ''' </summary>
    Public Sub GetAcsEventFinish()
        Try
            NET_DVR_StopRemoteConfig(m_lGetAcsEvent)
            m_lGetAcsEvent = -1
            m_lLogNum = 0
            Main.WriteText_To_Listbox(IP + "-->C_GetLog|GetAcsEventFinish:" & Format(Now, "dd-MMM-yyy HH:mm ") + " NET_DVR_GET_ACS_EVENT finish")
        Catch ex As Exception
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|GetAcsEventFinish:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Turns one record into up to two buffered rows. It adds an attendance row only for a person's
    ''' successful verification events and an event-log row for every record. Either row is skipped
    ''' if an identical key has already been seen by this instance.
    ''' </summary>
    Public Sub AddAcsEventToList(ByRef struEventCfg As NET_DVR_ACS_EVENT_CFG)
        EnrollNumber = struEventCfg.struAcsEventInfo.dwEmployeeNo
        If EnrollNumber Is Nothing Then
            EnrollNumber = ""
        End If
        workcode = ProcessMinorType(struEventCfg)
        T_Timeinout = GetStrLogTimeNoSecound(struEventCfg.struTime)
        T_TimeEventLog = GetStrLogTime(struEventCfg.struTime)


        status = struEventCfg.struAcsEventInfo.byAttendanceStatus

        strTemperature = struEventCfg.struAcsEventInfo.fCurrTemperature.ToString()
        ' Keeps the latest time. Because the strings have fixed-width, zero-padded fields,
        ' comparing them as strings orders them by time.
        If ckEvenlogTime = "" Then
            ckEvenlogTime = T_TimeEventLog
        Else
            If ckEvenlogTime < T_TimeEventLog Then
                ckEvenlogTime = T_TimeEventLog
            End If
        End If

        Main.WriteText_To_Listbox(IP + "-->C_GetLog|AddAcsEventToList:" + "DATA=" + T_Timeinout & " " & workcode & " " & EnrollNumber)
        ' Keys for the duplicate checks. The attendance key uses the time with seconds set to 00,
        ' so passes at 08:15:07 and 08:15:42 with the same person and result both map to 08:15:00
        ' and give one row. The event-log key keeps the seconds.
        Dim ValueAttLog = MachID & "," & "'" & T_Timeinout & "'" & "," & "'" & workcode.Trim() & "' ," & "'" & EnrollNumber & "'"
        Dim ValueEvenLog = MachID & "," & "'" & T_TimeEventLog & "'" & "," & "'" & workcode.Trim() & "' ," & "'" & EnrollNumber & "'"
        Try
            ' Only these five result names count as attendance, and only when an employee number
            ' is present.
            If Trim(EnrollNumber) <> "" And (workcode.Trim() = "MINOR_FACE_VERIFY_PASS" Or workcode.Trim() = "COMBINED_VERIFY_PASS" Or workcode.Trim() = "FINGERPRINT_COMPARE_PASS" Or workcode.Trim() = "LEGAL_CARD_PASS" Or workcode.Trim() = "CARD_INVALID_PERIOD") Then
                If ckLogTimeinout.Contains(ValueAttLog) = False Then
                    ckLogTimeinout.Add(ValueAttLog, "")
                    If sb.ToString().Length = 0 Then
                        ' The first row has no leading comma and later rows are prefixed with one,
                        ' which forms a comma-separated VALUES list. Values follow the derived
                        ' table's column order: PersonCardID, MachID, TimeInout, ID_TimeInout,
                        ' InOutMode, VerifyMode, WorkCode, Temperature.
                        sb.AppendLine(AddParams(sb_Params, EnrollNumber, MachID, T_Timeinout, CountAtLog, status, verifymode, workcode.Trim(), strTemperature))

                    Else
                        sb.AppendLine("," & AddParams(sb_Params, EnrollNumber, MachID, T_Timeinout, CountAtLog, status, verifymode, workcode.Trim(), strTemperature))

                    End If
                End If
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|Error ckLogTimeinout:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
        End Try
        '
        '***************************************************************
        Try
            If ckEventLog.Contains(ValueEvenLog) = False Then
                ckEventLog.Add(ValueEvenLog, "")
                If sb_Evenlog.ToString().Length = 0 Then
                    ' Four values per row, matching MachID, TimeInout, LogName and PersonCardID in
                    ' Save_Evenlog.
                    sb_Evenlog.AppendLine(AddParams(sb_EvenlogParams, MachID, T_TimeEventLog, workcode.Trim(), EnrollNumber))


                Else
                    sb_Evenlog.AppendLine("," & AddParams(sb_EvenlogParams, MachID, T_TimeEventLog, workcode.Trim(), EnrollNumber))

                End If
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|Error ckEventLog:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
        End Try
        '
        Ck_CountData = Ck_CountData + 1
        ' Ck_CountData counts every record, whether or not it produced a row, so a flush happens
        ' after each 200 records. Fresh buffers and parameter lists restart the numbering at @p0
        ' for the next batch.
        If Ck_CountData >= CountMax Then
            Save_attLog()
            Save_Evenlog()
            sb = New StringBuilder()
            sb_Evenlog = New StringBuilder()
            sb_Params = New List(Of Object)
            sb_EvenlogParams = New List(Of Object)
            'reset cken
            Ck_CountData = 0
        End If
        ' A record with a temperature above 0 starts a picture fetch for that exact second on a
        ' pool thread, so the window's thread is not held up.
        If Val(strTemperature) > 0 Then
            Dim t As DateTime
            With struEventCfg.struTime
                t = New DateTime(.dwYear, .dwMonth, .dwDay, .dwHour, .dwMinute, .dwSecond)
            End With
            ThreadPool.QueueUserWorkItem(AddressOf Save_File, t)

        End If


    End Sub
    Private Function AddParams(ByVal values As List(Of Object), ByVal ParamArray items() As Object) As String
        Dim names As New List(Of String)
        For Each item As Object In items
            names.Add("@p" & values.Count)
            values.Add(item)
        Next
        Return "(" & String.Join(",", names) & ")"
    End Function
    ''' <summary>
    ''' Fetches pictures for one moment by passing ds as both the start and the end of
    ''' C_GetPicture's range.
    ''' </summary>
    Public Sub Save_File(ds As DateTime)
        Dim nw = New C_GetPicture(Main, Machine)
        nw.GETEVEN_(ds, ds)
        nw = Nothing
    End Sub
    ''' <summary>
    ''' Writes all buffered attendance rows in one statement, and returns without touching the
    ''' database when the buffer is empty. NOT EXISTS skips any row whose person, time and machine
    ''' are already in ZFP_TimeInOut, so flushing the same row twice stores it once.
    ''' </summary>
    Public Function Save_attLog() As Boolean
        If sb.ToString().Length = 0 Then
            Exit Function
        End If
        Dim sqlstr As String
        Try
            sqlstr = "INSERT into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature)  SELECT  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature FROM  ( select * from (values " & sb.ToString() & ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature )) as b WHERE not exists (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and  ZFP_TimeInOut.TimeInout=b.TimeInout and  ZFP_TimeInOut.MachID=b.MachID ) order by b.ID_TimeInout"
            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ModulClass.sqlcon)
                cn.Open()
                Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, cn)
                ' Binds @p0 through @pN in list order, matching the names AddParams wrote into sb.
                For i As Integer = 0 To sb_Params.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, sb_Params(i))
                Next
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using

        Catch ex As Exception
            Save_attLog = False
            ' Failures are logged together with the full statement text.
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|Save_attLog:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace + vbNewLine + "-->" + sqlstr)


        End Try


    End Function
    ''' <summary>
    ''' Uses the same pattern for event-log rows, deduplicated against ZFP_Evenlog by log name, time
    ''' and machine. After a successful insert, the latest event time seen is stored on the machine.
    ''' </summary>
    Public Function Save_Evenlog() As Boolean
        If sb_Evenlog.ToString().Length = 0 Then
            Exit Function
        End If
        Dim sqlstr As String
        Try
            sqlstr = "INSERT into ZFP_Evenlog(MachID,TimeInout,LogName,PersonCardID)  SELECT  MachID,TimeInout,LogName,PersonCardID FROM  ( select * from (values " & sb_Evenlog.ToString() & ") as em (MachID,TimeInout,LogName,PersonCardID)) as b WHERE not exists (select * from ZFP_Evenlog where ZFP_Evenlog.LogName=b.LogName and  ZFP_Evenlog.TimeInout=b.TimeInout and  ZFP_Evenlog.MachID=b.MachID ) order by b.TimeInout"
            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ModulClass.sqlcon)
                cn.Open()
                Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sqlstr, cn)
                For i As Integer = 0 To sb_EvenlogParams.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, sb_EvenlogParams(i))
                Next
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
            ' Parses ckEvenlogTime, built by GetStrLogTime as yyyy-MM-dd HH:mm:ss. It splits on
            ' the space, then on - and :, and the Date constructor call converts the string parts
            ' to numbers.
            Dim ckTimeEvenlog() As String = ckEvenlogTime.Split(" ")
            Dim CkDateEvenlog() As String = ckTimeEvenlog(0).Split("-")
            Dim CkTimeLogEvenlog() As String = ckTimeEvenlog(1).Split(":")
            Machine.LastTimeEvenlog = New Date(CkDateEvenlog(0), CkDateEvenlog(1), CkDateEvenlog(2), CkTimeLogEvenlog(0), CkTimeLogEvenlog(1), CkTimeLogEvenlog(2))



        Catch ex As Exception
            Save_Evenlog = False
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|Save_Evenlog:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace + vbNewLine + "-->" + sqlstr)


        End Try


    End Function
    ''' <summary>
    ''' Called by the SDK, which passes back the window handle given to it as pUserData. Each data
    ''' record is copied into memory allocated here and posted to the window as message 1002, whose
    ''' handler frees it.
    ''' </summary>
    Private Sub ProcessGetAcsEventCallback(ByVal dwType As UInt32, ByVal lpBuffer As IntPtr, ByVal dwBufLen As UInt32, ByVal pUserData As IntPtr)
        Try
            If dwType = NET_SDK_CALLBACK_TYPE_DATA Then
                Dim struEventCfg As New NET_DVR_ACS_EVENT_CFG()

                struEventCfg = CType(Marshal.PtrToStructure(lpBuffer, GetType(NET_DVR_ACS_EVENT_CFG)), NET_DVR_ACS_EVENT_CFG)

                Dim pEventCfg As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(struEventCfg))
                Marshal.StructureToPtr(struEventCfg, pEventCfg, True)

                PostMessage(pUserData, 1002, CType(pEventCfg, Integer), 0)

            ElseIf dwType = NET_SDK_CALLBACK_TYPE_STATUS Then
                ' A status callback carries an integer status at the start of its buffer.
                Dim intStatus As Integer = Marshal.ReadInt32(lpBuffer)

                If intStatus = NET_SDK_CALLBACK_STATUS_SUCCESS Then
                    ' On success the finish message is posted. Its handler writes the rows left in
                    ' the buffers (fewer than 200) after the records posted before it.
                    PostMessage(pUserData, 1003, 0, 0)
                ElseIf intStatus = NET_SDK_CALLBACK_STATUS_FAILED Then
                    ' On failure only a log line is written, and no 1003 message is posted.
                    Main.WriteText_To_Listbox(IP + "-->C_GetLog|ProcessGetAcsEventCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + "NET_DVR_GET_ACS_EVENT failed")
                End If
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|ProcessGetAcsEventCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Copies the string's bytes, in the system default encoding, into destination. It returns
    ''' False without copying if they do not fit, and True without changes for an empty string.
    ''' </summary>
    Private Function StrToByteArray(ByRef destination As Byte(), ByVal data As String) As Boolean
        Try
            If data <> "" Then
                Dim array As Byte() = System.Text.Encoding.Default.GetBytes(data)

                If array.Length > destination.Length Then
                    Main.WriteText_To_Listbox(IP + "-->C_GetLog|StrToByteArray:The length of num is exceeding")
                    Return False
                End If

                For i As Integer = 0 To array.Length - 1
                    destination(i) = array(i)
                Next
                Return True
            Else

                Return True
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|StrToByteArray:" & Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Minute-level timestamp with the seconds forced to 00, used for attendance rows and their
    ''' duplicate key.
    ''' </summary>
    Private Function GetStrLogTimeNoSecound(ByRef time As NET_DVR_TIME) As String
        Return time.dwYear.ToString("0000") & "-" + time.dwMonth.ToString("00") & "-" + time.dwDay.ToString("00") & " " + time.dwHour.ToString("00") & ":" + time.dwMinute.ToString("00") & ":00"
    End Function

    ''' <summary>
    ''' Full timestamp whose fixed width keeps the string comparison in AddAcsEventToList in time
    ''' order.
    ''' </summary>
    Private Function GetStrLogTime(ByRef time As NET_DVR_TIME) As String
        Return time.dwYear.ToString("0000") & "-" + time.dwMonth.ToString("00") & "-" + time.dwDay.ToString("00") & " " + time.dwHour.ToString("00") & ":" + time.dwMinute.ToString("00") & ":" + time.dwSecond.ToString("00")
    End Function

    Private Function GetDateTime(ByRef time As NET_DVR_TIME) As DateTime
        Return New DateTime(time.dwYear, time.dwMonth, time.dwDay, time.dwHour, time.dwMinute, time.dwSecond)
    End Function

    ''' <summary>
    ''' Picks the TypeMap routine for the record's major type, and that routine writes the
    ''' minor-type name into CsTemp. CsTemp is cleared first, so a routine that sets nothing yields
    ''' an empty name rather than the previous record's name. Any other major value gives Unknown.
    ''' </summary>
    Private Function ProcessMinorType(ByRef struEventCfg As NET_DVR_ACS_EVENT_CFG) As String
        Try
            Dim strType As String
            type_Map.CsTemp = ""
            Select Case struEventCfg.dwMajor
                Case MAJOR_ALARM
                    type_Map.AlarmMinorTypeMap(struEventCfg)
                    strType = type_Map.CsTemp

                Case MAJOR_EXCEPTION
                    type_Map.ExceptionMinorTypeMap(struEventCfg)
                    strType = type_Map.CsTemp

                Case MAJOR_OPERATION
                    type_Map.OperationMinorTypeMap(struEventCfg)
                    strType = type_Map.CsTemp

                Case MAJOR_EVENT
                    type_Map.EventMinorTypeMap(struEventCfg)
                    strType = type_Map.CsTemp
                Case Else
                    strType = "Unknown"
            End Select
            ProcessMinorType = strType
        Catch ex As Exception
            Main.WriteError_To_Listbox(IP + "-->C_GetLog|ProcessMinorType:" & Format(Now, "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace)
        End Try
    End Function

    Private Sub C_GetLog_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
