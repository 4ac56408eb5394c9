' Pushes access-control schedule settings from database rows to a device over the EHome CMS PTXML
' channel. Each Set method reads rows through getTimeZone, getHoliday or getHolidayGroup and
' builds a JSON body by string concatenation. It hands the URL and body to C_ConfigMethod, which
' fills ptrCfg and struPTXML, then calls NET_ECMS_PutPTXMLConfig, logs the device's answer through
' Main and frees the unmanaged buffers. The fields strTemp, m_strInputXml, ptrCfg, struPTXML and
' m_szUrl are overwritten by every Set call, so one instance should run only one Set call at a
' time. The bodies refer to each other by number: a plan template names a week plan and a holiday
' group, and a holiday group names holiday plans.
Imports System.Runtime.InteropServices

Public Class C_AccessControl
    ''' <summary>
    ''' Request state for the put call; after each call it is copied back from C_ConfigMethod, and
    ''' its three buffer pointers are freed before the Set method returns.
    ''' </summary>
    Public struPTXML As New HCEHomeCMS.NET_EHOME_PTXML_PARAM
    Public m_szUrl(1023) As Byte '设置设备时，PTXML协议中定义的URL
    Dim strTemp As String
    Dim m_strInputXml As String
    ''' <summary>
    ''' Set by C_ConfigMethod.ConfigMethod, passed to NET_ECMS_PutPTXMLConfig, then released with
    ''' FreeHGlobal at the end of each Set method.
    ''' </summary>
    Dim ptrCfg As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Output buffer size given to ConfigMethod; the reply is later read using dwOutSize, not this
    ''' value.
    ''' </summary>
    Dim OutBufferLen As Integer = 1024
    ''' <summary>
    ''' The order Monday to Sunday fixes the order of the week-plan entries, and the lowercased
    ''' names form column names such as monday_start1.
    ''' </summary>
    Dim Day_Name = New String() {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}
    ''' <summary>
    ''' Used only to write log lines through WriteText_To_Listbox.
    ''' </summary>
    Dim Main As Mainserver
    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub
    ''' <summary>
    ''' Returns the ZFM_TimeZone rows for one id; the id is an Integer, so only a number is put into
    ''' the query text.
    ''' </summary>
    Public Function getTimeZone(ByVal timezoneid As Integer) As DataTable
        Dim ds As New DataSet
        Dim choice As New Mydata(adoConn, "", "")
        sqlStr = " select  * from ZFM_TimeZone with(nolock) where TimeZoneID=" & timezoneid & " "
        Try
            ds.Tables("ZFM_TimeZone").Clear()
        Catch ex As Exception
        End Try
        choice.GetDataset(ds, sqlStr, "ZFM_TimeZone", False)
        Return ds.Tables("ZFM_TimeZone")
    End Function
    ''' <summary>
    ''' Same pattern as getTimeZone, but against ZFM_Holiday by HolidayID.
    ''' </summary>
    Public Function getHoliday(ByVal id As Integer) As DataTable
        Dim ds As New DataSet
        Dim choice As New Mydata(adoConn, "", "")
        sqlStr = " select  * from ZFM_Holiday with(nolock) where HolidayID=" & id & " "
        Try
            ds.Tables("ZFM_Holiday").Clear()
        Catch ex As Exception
        End Try
        choice.GetDataset(ds, sqlStr, "ZFM_Holiday", False)
        Return ds.Tables("ZFM_Holiday")
    End Function

    ''' <summary>
    ''' Sends one weekly plan. The string id is converted to Integer for the lookup, so it must be
    ''' numeric text. Returns True whenever the put call succeeds, even if the device reports a
    ''' non-1 statusCode.
    ''' </summary>
    Public Function SetTimeZone(ByVal Machine As C_MachineEHome, ByVal timezoneid As String) As Boolean
        strTemp = "/ISAPI/AccessControl/UserRightWeekPlanCfg/{0}?format=json"
        strTemp = String.Format(strTemp, timezoneid)

        Dim resBody As String
        ' Only the first returned row is used.
        Dim dt As DataTable = getTimeZone(timezoneid)
        Dim xstart As String
        Dim xend As String
        Dim Enable As String

        If dt.Rows.Count > 0 Then
            m_strInputXml = "{""UserRightWeekPlanCfg"": {""enable"": true,""WeekPlanCfg"": ["

            ' Seven days times three segments gives 21 WeekPlanCfg entries.
            For i As Integer = 0 To CType(Day_Name, String()).Count - 1
                For j As Integer = 1 To 3
                    ' A stored value such as 08:30 gains seconds and becomes 08:30:00, the form
                    ' sent as beginTime.
                    xstart = "" & dt.Rows(0)(CStr(Day_Name(i)).ToLower & "_start" & j) & ":00"
                    xend = "" & dt.Rows(0)(CStr(Day_Name(i)).ToLower & "_end" & j) & ":00"

                    ' A segment is disabled only when both ends are midnight: 00:00 to 00:00 gives
                    ' false, but 00:00 to 24:00 gives true.
                    If xstart = "00:00:00" And xend = "00:00:00" Then
                        Enable = "false"
                    Else
                        Enable = "true"
                    End If
                    ' The very last entry (Sunday, id 3) is written without a trailing comma so
                    ' the JSON array closes cleanly.
                    If CStr(Day_Name(i)) = "Sunday" And j = 3 Then
                        m_strInputXml &= "{""week"": """ & CStr(Day_Name(i)) & """,""id"": " & j & ",""enable"": " & Enable & ",""TimeSegment"": {""beginTime"": """ & xstart & """,""endTime"": """ & xend & """}}"
                    Else
                        m_strInputXml &= "{""week"": """ & CStr(Day_Name(i)) & """,""id"": " & j & ",""enable"": " & Enable & ",""TimeSegment"": {""beginTime"": """ & xstart & """,""endTime"": """ & xend & """}},"
                    End If
                Next
            Next
            m_strInputXml &= "]}}"
        Else
            ' No week plan with this id: nothing is built, so nothing is sent.
            Return False
        End If
        ' C_ConfigMethod starts from the current struPTXML and m_szUrl, and both are copied back
        ' afterwards, because the freed pointers below are read from struPTXML.
        Dim SetCfg As New C_ConfigMethod(struPTXML, m_szUrl)
        SetCfg.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = SetCfg.struPTXML
        m_szUrl = SetCfg.m_szUrl
        ' When the put call fails, the SDK's last error is logged and the buffers are still freed
        ' before returning False.
        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->TimeZone Error !!! :" & timezoneid & " : " & HCEHomeCMS.NET_ECMS_GetLastError())
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else
            ' The reply is read as ANSI text of exactly dwOutSize bytes; an empty reply is neither
            ' parsed nor logged.
            resBody = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CInt(struPTXML.dwOutSize))
            If resBody <> String.Empty Then
                Dim ResStatus As ResponseStatus = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResponseStatus)(resBody)
                ' statusCode 1 is logged as success; any other code is logged with its
                ' subStatusCode and the full reply body.
                If ResStatus.statusCode = 1 Then
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->TimeZone Success:" & timezoneid)
                Else
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->TimeZone Error !!! :" & timezoneid & " : " & ResStatus.subStatusCode & vbNewLine & resBody)
                End If
            End If
            ' The three request buffers and ptrCfg are freed on this path as well, so each Set
            ' call releases what ConfigMethod allocated.
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function
    ''' <summary>
    ''' Sends the user-right plan template whose number equals the time-zone id, linking week plan
    ''' timezoneid to a holiday group. It reads dt.Rows(0), so a matching ZFM_TimeZone row must
    ''' exist.
    ''' </summary>
    Public Function SetEnableUserRightPlanTemplate(ByVal Machine As C_MachineEHome, ByVal timezoneid As String) As Boolean
        strTemp = "/ISAPI/AccessControl/UserRightPlanTemplate/{0}?format=json"
        strTemp = String.Format(strTemp, timezoneid)

        Dim resBody As String
        Dim dt As DataTable = getTimeZone(timezoneid)
        Dim xchkUseHolidayType As String
        ' When chkUseHolidayType2 is set, the template names holiday groups 1 and 2 ("1,2");
        ' otherwise it names group 1 only.
        If dt.Rows(0)("chkUseHolidayType2") = True Then
            xchkUseHolidayType = "1,2"
        Else
            xchkUseHolidayType = "1"
        End If

        ' Template 2 is sent disabled, and every other id is sent enabled; for example "2" gives
        ' enable false and "3" gives enable true.
        If CDbl(timezoneid) = 2 Then
            m_strInputXml = "{""UserRightPlanTemplate"": {""enable"": false,""templateName"": """", ""weekPlanNo"": " & timezoneid & ",""holidayGroupNo"": """ & xchkUseHolidayType & """}}"
        Else
            m_strInputXml = "{""UserRightPlanTemplate"": {""enable"": true,""templateName"": """", ""weekPlanNo"": " & timezoneid & ",""holidayGroupNo"": """ & xchkUseHolidayType & """}}"
        End If


        Dim SetCfg As New C_ConfigMethod(struPTXML, m_szUrl)
        SetCfg.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = SetCfg.struPTXML
        m_szUrl = SetCfg.m_szUrl
        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->SetEnableUserRightPlanTemplate Error !!! :" & timezoneid & " : " & HCEHomeCMS.NET_ECMS_GetLastError())
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else
            resBody = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CInt(struPTXML.dwOutSize))
            If resBody <> String.Empty Then
                Dim ResStatus As ResponseStatus = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResponseStatus)(resBody)
                If ResStatus.statusCode = 1 Then
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->SetEnableUserRightPlanTemplate Success:" & timezoneid)
                Else
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->SetEnableUserRightPlanTemplate Error !!! :" & timezoneid & " : " & ResStatus.subStatusCode & vbNewLine & resBody)
                End If
            End If
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Sends one holiday plan: a date range from the ZFM_Holiday row plus three daily time
    ''' segments, following the same put, log and free steps as SetTimeZone.
    ''' </summary>
    Public Function SetHoliday(ByVal Machine As C_MachineEHome, ByVal id As String) As Boolean
        strTemp = "/ISAPI/AccessControl/UserRightHolidayPlanCfg/{0}?format=json"
        strTemp = String.Format(strTemp, id)

        Dim resBody As String
        Dim dt As DataTable = getHoliday(id)
        Dim xstart As String
        Dim xend As String
        Dim Enable As String
        Dim beginDate As String
        Dim endDate As String

        If dt.Rows.Count > 0 Then
            xstart = "00:00:00"
            xend = "00:00:00"
            Enable = "true"
            ' Dates are sent as yyyy-MM-dd formatted with the cien culture, so the device receives
            ' a fixed pattern whatever the machine's locale.
            beginDate = CDate(dt.Rows(0)("StartDate") & "").ToString("yyyy-MM-dd", cien)
            endDate = CDate(dt.Rows(0)("EndDate") & "").ToString("yyyy-MM-dd", cien)

            m_strInputXml = "{""UserRightHolidayPlanCfg"": {""enable"": true,""beginDate"": """ & beginDate & """,""endDate"": """ & endDate & """,""HolidayPlanCfg"": ["

            ' Columns time_start1 to time_start3 and time_end1 to time_end3 feed the three
            ' segments, each gaining seconds as in SetTimeZone.
            For j As Integer = 1 To 3
                xstart = "" & dt.Rows(0)("time_start" & j) & ":00"
                xend = "" & dt.Rows(0)("time_end" & j) & ":00"

                If xstart = "00:00:00" And xend = "00:00:00" Then
                    Enable = "false"
                Else
                    Enable = "true"
                End If
                ' The third segment omits the trailing comma so the HolidayPlanCfg array is valid
                ' JSON.
                If j = 3 Then
                    m_strInputXml &= "{""id"": " & j & ",""enable"": " & Enable & ",""TimeSegment"": {""beginTime"": """ & xstart & """,""endTime"": """ & xend & """}}"
                Else
                    m_strInputXml &= "{""id"": " & j & ",""enable"": " & Enable & ",""TimeSegment"": {""beginTime"": """ & xstart & """,""endTime"": """ & xend & """}},"
                End If
            Next
            m_strInputXml &= "]}}"
        Else
            ' No holiday with this id: nothing is built, so nothing is sent.
            Return False
        End If
        Dim SetCfg As New C_ConfigMethod(struPTXML, m_szUrl)
        SetCfg.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = SetCfg.struPTXML
        m_szUrl = SetCfg.m_szUrl
        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Holiday Error !!! :" & id & " : " & HCEHomeCMS.NET_ECMS_GetLastError())
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else
            resBody = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CInt(struPTXML.dwOutSize))
            If resBody <> String.Empty Then
                Dim ResStatus As ResponseStatus = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResponseStatus)(resBody)
                If ResStatus.statusCode = 1 Then
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Holiday Success:" & id)
                Else
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Holiday Error !!! :" & id & " : " & ResStatus.subStatusCode & vbNewLine & resBody)
                End If
            End If
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Sends the holiday group numbered by HolidayType, naming it GroupName plus that number and
    ''' listing the holiday plans that belong to it.
    ''' </summary>
    Public Function SetHolidayGroup(ByVal Machine As C_MachineEHome, ByVal HolidayType As String) As Boolean
        Dim resBody As String
        Dim holidayPlanNo As String = "1"

        strTemp = "/ISAPI/AccessControl/UserRightHolidayGroupCfg/{0}?format=json"
        strTemp = String.Format(strTemp, HolidayType)

        ' For example, holidays with HolidayID 4 and 7 under this type give holidayPlanNo "4,7";
        ' no holidays give "1".
        holidayPlanNo = getHolidayGroup(HolidayType)
        m_strInputXml = "{""UserRightHolidayGroupCfg"": {""enable"": true,""groupName"": ""GroupName" & HolidayType & """,""holidayPlanNo"": """ & holidayPlanNo & """}}"

        Dim SetCfg As New C_ConfigMethod(struPTXML, m_szUrl)
        SetCfg.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = SetCfg.struPTXML
        m_szUrl = SetCfg.m_szUrl
        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> HolidayGroup Error !!! :" & 1 & " : " & HCEHomeCMS.NET_ECMS_GetLastError())
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else
            resBody = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CInt(struPTXML.dwOutSize))
            If resBody <> String.Empty Then
                Dim ResStatus As ResponseStatus = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResponseStatus)(resBody)
                If ResStatus.statusCode = 1 Then
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> HolidayGroup Success:" & 1)
                Else
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> HolidayGroup Error !!! :" & 1 & " : " & ResStatus.subStatusCode & vbNewLine & resBody)
                End If
            End If
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Joins the HolidayID of every ZFM_Holiday row with the given HolidayType into a
    ''' comma-separated list, in the order the rows are returned.
    ''' </summary>
    Public Function getHolidayGroup(ByVal id As Integer) As String
        Dim ds As New DataSet
        Dim choice As New Mydata(adoConn, "", "")
        sqlStr = " select  * from ZFM_Holiday with(nolock) where HolidayType=" & id & " "
        Try
            ds.Tables("ZFM_Holiday").Clear()
        Catch ex As Exception
        End Try
        choice.GetDataset(ds, sqlStr, "ZFM_Holiday", False)
        Dim txt As String
        txt = ""
        ' With no matching rows, plan 1 is used so the group body never carries an empty
        ' holidayPlanNo.
        If ds.Tables("ZFM_Holiday").Rows.Count = 0 Then

            txt = 1
        Else
            For Each Row As DataRow In ds.Tables("ZFM_Holiday").Rows
                If txt = "" Then
                    txt = Row("HolidayID") & ""
                Else
                    txt = txt & "," & Row("HolidayID") & ""
                End If

            Next
        End If

        Return txt
    End Function

End Class
