' Downloads access-control event records from a device for a time range, page by page, and stores
' them in SQL Server as attendance punches and event-log rows. getDataRelog reads the pending
' relog command for a machine, returns its start and end times, and marks the command as sent.
' getEventLog, through the unmanaged-buffer post call, or getEventLogHTTP, through an
' authenticated HTTP POST, then asks the device for 30 records at a time and turns each record
' into VALUES text held in the shared StringBuilders sb and sb_Evenlog. When the device reports
' the last page, Save_attLog and Save_Eventlog insert those rows, skipping ones already stored,
' and UpdateCommand closes the command with a return code; ReInsertCommand puts a failed command
' back in the queue up to a retry limit. The remaining functions turn numeric event, card, channel
' and zone codes into display names.
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Text
Imports System.Net.Http.Headers
Imports SellaVex.HCEHomeCMS
Imports System.IO
Imports System.Net

Public Class C_Relog
    ''' <summary>
    ''' Parameter block for the post call; getEventLog reassigns it from C_ConfigMethod before every
    ''' page and frees its pRequestUrl, pInBuffer and pOutBuffer pointers after every post.
    ''' </summary>
    Public struPTXML As NET_EHOME_PTXML_PARAM = New NET_EHOME_PTXML_PARAM()
    ''' <summary>
    ''' 256-byte buffer handed to C_ConfigMethod on each page and reassigned from it afterwards.
    ''' </summary>
    Private m_szUrl() As Byte = New Byte(255) {}
    Dim strTemp As String
    Dim m_strInputXml As String
    ''' <summary>
    ''' Unmanaged block passed to NET_ECMS_PostPTXMLConfig; getEventLog releases it with FreeHGlobal
    ''' after each post, on failure and on success alike, so every page gets a fresh one through
    ''' ConfigMethod.
    ''' </summary>
    Dim ptrCfg As IntPtr = IntPtr.Zero
    Private OutBufferLen As Int32 = 1024

    Private m_szInputBuffer(1500 - 1) As Byte
    Dim EHDemoPublic As New EHDemoPublic
    ''' <summary>
    ''' VALUES rows for ZFP_TimeInOut with eight values each, in the order of Save_attLog's em
    ''' column list; each row after the first starts with a comma, so the text can be pasted into a
    ''' VALUES list as it is.
    ''' </summary>
    Dim sb As Text.StringBuilder
    ''' <summary>
    ''' VALUES rows for ZFP_Evenlog with four values each (MachID, time, event name, employee
    ''' number), built with the same leading-comma rule as sb.
    ''' </summary>
    Dim sb_Evenlog As Text.StringBuilder
    ''' <summary>
    ''' Keys of rows already appended to sb_Evenlog during a getEventLog download, so a record seen
    ''' twice adds only one row; getEventLogHTTP keeps its own local table instead.
    ''' </summary>
    Dim ckEventLog As New Hashtable
    Dim ckEvenlogTime As String = ""
    ''' <summary>
    ''' Keys (machine, punch time, employee) of rows already appended to sb; both download methods
    ''' clear it when they start, and again after a save.
    ''' </summary>
    Dim ckLogTimeinout As New Hashtable
    Dim strTemperature As String = ""
    ''' <summary>
    ''' In/out mode written into each punch row; it is a String, so the Integer codes 0 to 6
    ''' assigned to it are stored as text such as "2".
    ''' </summary>
    Dim status As String = ""
    ''' <summary>
    ''' verifymode and CountAtLog fill the VerifyMode and ID_TimeInout slots of every punch row;
    ''' nothing in this class assigns either after initialization, so both go out as 0.
    ''' </summary>
    Dim verifymode As Integer = 0
    Dim CountAtLog As Integer = 0
    ''' <summary>
    ''' In getEventLog, EnrollNumber holds the current record's quoted employee number and workcode
    ''' its minor-type name; as fields they are shared, which the lock also covers.
    ''' </summary>
    Private EmployeeID, EnrollNumber, workcode As String
    ''' <summary>
    ''' Serializes the two download methods on one instance, since both rebuild and fill the same
    ''' sb, sb_Evenlog, ckLogTimeinout, status and strTemperature fields.
    ''' </summary>
    Private m_csLock As New Object()
    ''' <summary>
    ''' Returns through Startdate and Enddate the date range of a pending relog command for MachID,
    ''' then marks the command as sent. A row counts as pending when statusDel is 0, CmdTransTime is
    ''' null and CmdContent starts with strComman, which is quoted with SqlQuote and followed by the
    ''' % wildcard. When no row matches, Startdate and Enddate keep the values the caller passed in.
    ''' </summary>
    Public Sub getDataRelog(ByVal MachID As Double, ByVal strComman As String, ByRef Startdate As String, ByRef Enddate As String)
        Dim MyData As New DataSet
        Dim MyAdo As New Mydata(adoConn, "", "")
        Dim myStrcommand As String
        Try
            MyData.Tables("ZFP_CommanManchine").Clear()
        Catch ex As Exception
        End Try
        sqlStr = " select  * from ZFP_CommanManchine with(nolock) " & _
                " Where  statusDel=0 and CmdContent like '" & SqlQuote(strComman) & "%' " & _
                " and  CmdTransTime is null " & _
                " and  ZFP_CommanManchine.MachID = " & MachID
        MyAdo.GetDataset(MyData, sqlStr, "ZFP_CommanManchine", False)
        If MyData.Tables("ZFP_CommanManchine").Rows.Count > 0 Then
            For Each dr As DataRow In MyData.Tables("ZFP_CommanManchine").Rows
                Try
                    ' Strips relog= and splits on commas: "relog=A,B" gives Startdate "A" and
                    ' Enddate "B". With several matching rows each one overwrites the outputs, so
                    ' the last row read wins; content without a comma sets Startdate to the whole
                    ' remainder, fails on index 1 in the Try, and leaves Enddate as it was.
                    myStrcommand = (dr("CmdContent") & "").Replace("relog=", "")
                    Dim dateRange() As String = myStrcommand.Split(",")
                    Startdate = dateRange(0) & ""
                    Enddate = dateRange(1) & ""
                Catch ex As Exception
                End Try
            Next
        End If

        ' Stamps CmdTransTime on the rows matching the same conditions as the select, so the
        ' command is not picked up again; ReInsertCommand clears CmdTransTime to queue it once
        ' more. A failed update is swallowed and the connection is still closed.
        Dim cn As New connExecute(0)
        cn.Open()
        cn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate() " & _
            " Where  statusDel=0 and " & _
            " CmdContent like '" & SqlQuote(strComman) & "%' " & _
                    "  and  CmdTransTime is null and MachID= " & MachID

        cn.cmdConnection()
        Try
            cn.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        cn.Close()
    End Sub
    ''' <summary>
    ''' Downloads events for Machine between startdate and Enddate over the device session in
    ''' Machine.m_iUserID, saves them and closes command CmdID. Each pass posts one search page,
    ''' parses the JSON reply into AcsEventObject, appends rows to sb and sb_Evenlog, and moves the
    ''' search position on by the number of records returned. A failed post or empty reply closes
    ''' the command with the last error and re-queues it; a missing reply, missing AcsEvent or NO
    ''' MATCH closes it with 0 and saves nothing; the last page saves, then closes with 0.
    ''' </summary>
    Public Sub getEventLog(ByVal Machine As C_MachineEHome, ByVal Main As Mainserver, ByVal startdate As String, ByVal Enddate As String, ByVal CmdID As String)
        SyncLock m_csLock
            Dim strRequestUrl As String = "/ISAPI/AccessControl/AcsEvent?format=json"
            ' Search offset sent as searchResultPosition; it starts at 0 and grows by numOfMatches
            ' after every page, giving 0, 30, 60 and so on for full pages.
            Dim purgePosition As String = "0"

            Dim major = 5
            Dim minor = 0
            Dim start = 1
            sb = New Text.StringBuilder
            sb_Evenlog = New Text.StringBuilder
            ' Both dedup tables are emptied on entry, so keys left from an earlier download on
            ' this instance cannot suppress rows in this one.
            ckLogTimeinout.Clear()
            ckEventLog.Clear()
            While (True)
                ' With purgePosition "30" the body reads
                ' {"AcsEventCond":{"searchID":"1","searchResultPosition":30,"maxResults":30,"major":5,"minor":0,"startTime":"S","endTime":"E"}},
                ' where S and E are startdate and Enddate inserted as given; the closing quote and
                ' braces come on the next line.
                Dim strParams As String = "{""AcsEventCond"":{""searchID"":""1"",""searchResultPosition"":" & purgePosition & ",""maxResults"":" + "30" + ",""major"":" & major & ",""minor"":" & minor & ",""startTime"":""" + startdate + """,""endTime"":""" + Enddate
                strParams = strParams & """}}"

                ' 51200-byte input length handed to ConfigMethod together with the URL and the
                ' JSON body.
                Dim dwInLen As Integer = 50 * 1024
                ' A new C_ConfigMethod is built from the current struPTXML and m_szUrl for every
                ' page, and its struPTXML and m_szUrl are assigned back to the fields, so the post
                ' and the FreeHGlobal calls below work on the pointers held after ConfigMethod
                ' ran.
                Dim objConfig = New C_ConfigMethod(struPTXML, m_szUrl)
                objConfig.ConfigMethod(ptrCfg, strRequestUrl, strParams, dwInLen)
                struPTXML = objConfig.struPTXML
                m_szUrl = objConfig.m_szUrl
                ' On a failed post the error code is logged, the four unmanaged blocks are freed,
                ' the command is closed and re-queued, and the method returns; Return inside
                ' SyncLock still releases the lock. Rows gathered on earlier pages are not saved
                ' on this path.
                If (NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) = False) Then
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> C_Relog|getEventLog ErrorCode :" & NET_ECMS_GetLastError())
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)
                    ' UpdateCommand must run before ReInsertCommand: the update stamps CmdOverTime
                    ' and the re-queue then clears it with CmdTransTime and CmdReturn, and in the
                    ' other order the re-queued row would be closed again.
                    UpdateCommand(CmdID, NET_ECMS_GetLastError())
                    ReInsertCommand(CmdID)
                    Return
                End If
                Dim strResponse As String = ""
                ' The reply is read as ANSI text of exactly dwOutSize bytes, and this has to
                ' happen before pOutBuffer is released on the next lines.
                strResponse = Runtime.InteropServices.Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Int32))
                Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
                Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)
                ' An empty reply is handled like a failed request: the error is stored and the
                ' command is queued again, instead of asking for the same position forever.
                If strResponse <> "" Then

                    ' Malformed JSON throws here, and nothing in getEventLog catches it, so it
                    ' leaves the method without closing the command.
                    Dim acsReply = JsonConvert.DeserializeObject(Of AcsEventObject)(strResponse)

                    If acsReply Is Nothing Then
                        UpdateCommand(CmdID, 0)
                        Exit While
                    End If
                    If acsReply.AcsEvent Is Nothing Then
                        Main.WriteText_To_Listbox("AcsEvent is NULL!")
                        UpdateCommand(CmdID, 0)
                        Exit While
                    End If
                    Dim responseStatusStrg As String = acsReply.AcsEvent.responseStatusStrg
                    ' NO MATCH ends the download with CmdReturn 0 and no save, whatever earlier
                    ' pages added to sb.
                    If responseStatusStrg.Equals("NO MATCH") Then
                        Main.WriteText_To_Listbox("NO MATCH")
                        UpdateCommand(CmdID, 0)
                        Exit While
                    End If

                    For Each item In acsReply.AcsEvent.InfoList
                        Dim strMajorType As String = ProcessMajorType(item.major.ToString())
                        ' The minor-type name, such as FACE_VERIFY_PASS, becomes workcode; it
                        ' decides whether the record is a punch and is stored as WorkCode and as
                        ' the event-log LogName.
                        Dim strMinnorType As String = ProcessMinorType(item.major.ToString(), item.minor.ToString())
                        Dim DateOrg As String = item.time
                        Dim EmployeeID As String = item.netUser
                        Dim RemoteHostAddr As String = item.remoteHostAddr
                        Dim CardNumber As String = item.cardNo
                        Dim CardType As String = CardTypeMap(item.cardType.ToString())
                        Dim WhiteListNo As String = item.whiteListNo.ToString()
                        Dim ReportChannel As String = ProcessReportChannel(item.reportChannel.ToString())
                        Dim CardReaderKind As String = ProcessCardReader(item.cardReaderKind.ToString())
                        Dim CardReaderNo As String = item.cardReaderNo.ToString()
                        Dim DoorNo As String = item.doorNo.ToString()
                        Dim VerifyNo As String = item.verifyNo.ToString()
                        Dim AlarmInNo As String = item.alarmInNo.ToString()
                        Dim AlarmOutNo As String = item.alarmOutNo.ToString()
                        Dim CaseSensorNo As String = item.caseSensorNo.ToString()
                        Dim RS485No As String = item.RS485No.ToString()
                        Dim MultiCardGroupNo As String = item.multiCardGroupNo.ToString()
                        Dim AccessChannel As String = item.accessChannel.ToString()
                        Dim DeviceNo As String = item.deviceNo.ToString()
                        Dim DistractControlNo As String = item.distractControlNo.ToString()
                        ' A missing employeeNoString becomes "", which keeps the record out of the
                        ' punch rows but not out of the event log.
                        Dim EmployeeNo As String = If(item.employeeNoString Is Nothing, "", item.employeeNoString)
                        Dim LocalControllerID As String = item.localControllerID.ToString()
                        Dim InternetAccess As String = ProcessInternatAccess(item.InternetAccess.ToString())
                        Dim Type As String = ProcessByType(item.type.ToString())
                        Dim MACAddr As String = item.MACAddr
                        Dim SwipeCardType As String = ProcessSwipeCard(item.swipeCardType.ToString())
                        Dim SerialNo As String = item.serialNo.ToString()
                        Dim ChannelControllerID As String = item.channelControllerID.ToString()
                        Dim ChannelControllerLampID As String = item.channelControllerLampID.ToString()
                        Dim ChannelControllerIRAdaptorID As String = item.channelControllerIRAdaptorID.ToString()
                        Dim ChannelControllerIREmitterID As String = item.channelControllerIREmitterID.ToString()
                        Dim UserType As String = item.userType
                        Dim CurrentVerifyMode As String = item.currentVerifyMode
                        Dim filename As String = item.filename

                        Dim attendanceStatus As String = If(item.attendanceStatus Is Nothing, "", item.attendanceStatus)
                        Dim label As String = If(item.label Is Nothing, "", item.label)
                        Dim statusValue As String = If(item.statusValue Is Nothing, "", item.statusValue)
                        Dim pictureURL As String = If(item.pictureURL Is Nothing, "", item.pictureURL)
                        Dim picturesNumber As String = If(item.picturesNumber Is Nothing, "", item.picturesNumber)

                        ' The device time goes through ConvertDateRelog and is then parsed with
                        ' the cien culture; a result that cannot be parsed throws, and this loop
                        ' does not catch it.
                        DateOrg = ConvertDateRelog(item.time)
                        Dim oDate = DateTime.Parse(DateOrg, cien)

                        Dim dateCvt As Object
                        ' With UseSecound False the punch time loses its seconds: 08:15:42 becomes
                        ' 08:15:00, so two passes by one person within that minute share a key and
                        ' only the first is kept. dateCvtString always keeps the seconds and is
                        ' used for the event-log row.
                        If UseSecound = False Then
                            dateCvt = oDate.ToString("yyyy-MM-dd HH:mm:00", cien)
                        Else
                            dateCvt = oDate.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        End If
                        Dim dateCvtString As String = oDate.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        workcode = strMinnorType
                        ' Quoted once here, then reused in both keys and in the punch row text.
                        EnrollNumber = SqlQuote(EmployeeNo)

                        ' The label is compared in lower case, so "Break Out" gives 3; an empty or
                        ' unknown label gives 6.
                        If label.ToLower = "check in" Then
                            status = 0
                        ElseIf label.ToLower = "check out" Then
                            status = 1
                        ElseIf label.ToLower = "break in" Then
                            status = 2
                        ElseIf label.ToLower = "break out" Then
                            status = 3
                        ElseIf label.ToLower = "overtime in" Then
                            status = 4
                        ElseIf label.ToLower = "overtime out" Then
                            status = 5
                        Else
                            status = 6
                        End If

                        Try
                            ' A reading of exactly "0" means there is no temperature. Any other
                            ' value is cut to its first five characters, for example "36.55" stays
                            ' "36.55" and "36.5" stays "36.5".
                            If (item.currTemperature & "") = "0" Then
                                strTemperature = ""
                            Else
                                Try
                                    strTemperature = SqlQuote(Microsoft.VisualBasic.Left(item.currTemperature & "", 5))
                                Catch ex As Exception
                                    strTemperature = ""
                                End Try
                            End If

                        Catch ex As Exception
                            strTemperature = ""
                        End Try

                        ' strtime has the same parts Save_attLog tests in NOT EXISTS (MachID,
                        ' time, PersonCardID), so one batch cannot hold two rows that test would
                        ' treat as the same punch. strEvenlog is both the event key and the row
                        ' text, e.g. 7,'<time>','FACE_VERIFY_PASS' ,'E01'.
                        Dim strtime As String = Machine.MachID & ",'" & dateCvt & "','" & EnrollNumber & "'"
                        Dim strEvenlog As String = Machine.MachID & ",'" & dateCvtString & "','" & workcode.Trim() & "' ,'" & EnrollNumber & "'"
                        Try
                            ' Only records with an employee number and one of these six event
                            ' names become punch rows; And and Or evaluate every operand here,
                            ' which only costs extra string compares.
                            If (Trim(EnrollNumber & "")) <> "" And (workcode.Trim() = "FACE_VERIFY_PASS" Or workcode.Trim() = "MINOR_FACE_VERIFY_PASS" Or workcode.Trim() = "COMBINED_VERIFY_PASS" _
               Or workcode.Trim() = "FINGERPRINT_COMPARE_PASS" Or workcode.Trim() = "LEGAL_CARD_PASS" Or workcode.Trim() = "CARD_INVALID_PERIOD") Then
                                If Not ckLogTimeinout.Contains(strtime) Then
                                    ckLogTimeinout.Add(strtime, "")

                                    ' The eight values follow Save_attLog's em list: PersonCardID,
                                    ' MachID, TimeInout, ID_TimeInout, InOutMode, VerifyMode,
                                    ' WorkCode, Temperature.
                                    If sb.ToString().Length = 0 Then
                                        sb.AppendLine("('" & EnrollNumber & "'," & Machine.MachID & ",'" & dateCvt & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & workcode.Trim() & "" & "','" & strTemperature & "')")
                                    Else
                                        sb.AppendLine(",('" & EnrollNumber & "'," & Machine.MachID & ",'" & dateCvt & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & workcode.Trim() & "" & "','" & strTemperature & "')")
                                    End If
                                End If

                            End If

                        Catch ex As Exception
                        End Try

                        Try
                            ' Every record, whatever its event and with or without an employee
                            ' number, gets one event-log row per distinct key.
                            If Not ckEventLog.Contains(strEvenlog) Then
                                ckEventLog.Add(strEvenlog, "")
                                If sb_Evenlog.ToString().Length = 0 Then
                                    sb_Evenlog.AppendLine("(" & strEvenlog & ")")
                                Else
                                    sb_Evenlog.AppendLine(",(" & strEvenlog & ")")
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    ' nextPosition takes the String purgePosition through an implicit conversion
                    ' and adds numOfMatches: from "60" with 30 matches the next request starts at
                    ' 90.
                    Dim nextPosition As Integer = 0
                    nextPosition = purgePosition
                    Dim numOfMatched As Integer = acsReply.AcsEvent.numOfMatches
                    nextPosition += numOfMatched
                    purgePosition = nextPosition.ToString()

                    ' Application.DoEvents lets the Windows Forms message queue run between pages,
                    ' so list-box writes made during a long download can be shown.
                    System.Windows.Forms.Application.DoEvents()
                    ' Saving happens only at the end of the paging loop, so every page is held in
                    ' memory until OK, or a short MORE page, arrives. The dedup tables are cleared
                    ' afterwards, and again when a download starts, so no download skips events
                    ' held from one that ended another way.
                    If acsReply.AcsEvent.responseStatusStrg.Equals("OK") Then
                        ' The whole event-log VALUES text is written to the list box as one entry
                        ' before it is saved.
                        Main.WriteText_To_Listbox("Save EventLog : " & sb_Evenlog.ToString())
                        Save_attLog()
                        Save_Eventlog()
                        Main.WriteText_To_Listbox("OK Total : " & purgePosition)
                        ckLogTimeinout.Clear()
                        ckEventLog.Clear()
                        UpdateCommand(CmdID, 0)
                        Exit While
                    ElseIf acsReply.AcsEvent.responseStatusStrg.Equals("MORE") Then
                        ' A MORE page with fewer than 30 records also counts as the last page; a
                        ' full MORE page, or any other status, loops for the next page. 75 matches
                        ' arrive as 30, 30 and 15, and the page of 15 ends the loop.
                        If numOfMatched < 30 Then
                            Main.WriteText_To_Listbox("Save EventLog : " & sb_Evenlog.ToString())
                            Save_attLog()
                            Save_Eventlog()
                            Main.WriteText_To_Listbox("OK Total : " & purgePosition)
                            ckLogTimeinout.Clear()
                            ckEventLog.Clear()
                            UpdateCommand(CmdID, 0)
                            Exit While
                        End If
                    End If
                Else
                    UpdateCommand(CmdID, NET_ECMS_GetLastError())
                    ReInsertCommand(CmdID)
                    Exit While
                End If
            End While
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same paging download as getEventLog, but each page is an HTTP POST to the device at ip,
    ''' authenticated with username and pass. It also saves a picture, a ZFP_ShowPhoto row and a
    ''' temperature row for records that carry a picture URL. Any exception ends the download with
    ''' CmdReturn 10 and no re-queue.
    ''' </summary>
    Public Sub getEventLogHTTP(ByVal Machine As C_MachineEHome, ByVal Main As Mainserver, ByVal startdate As String, ByVal Enddate As String, ByVal CmdID As String, ByVal ip As String, ByVal username As String, ByVal pass As String)
        Dim strRequestUrl As String = "/ISAPI/AccessControl/AcsEvent?format=json"
        ' requestUri is plain http built from ip and the fixed search path; ip is pasted in as
        ' given.
        Dim requestUri As String = "http://" & ip & strRequestUrl
        SyncLock m_csLock
            Dim purgePosition As String = "0"
            Dim major = 5
            Dim minor = 0
            ' Event-log keys live in this local table, so every call starts with it empty;
            ' ckEventLog is not touched by this method.
            Dim eventLogKeys As New Hashtable
            sb = New Text.StringBuilder
            sb_Evenlog = New Text.StringBuilder
            ckLogTimeinout.Clear()
            While (True)
                ' A new request object is built per page because an HttpWebRequest can be sent
                ' only once; NetworkCredential lets the framework answer the device's
                ' authentication challenge.
                Dim request As HttpWebRequest = WebRequest.Create(requestUri)
                request.ContentType = "application/json"
                request.Method = "POST"
                request.Credentials = New NetworkCredential(username, pass)
                ' The search body matches getEventLog's, with maxResults 30, major 5 and minor 0
                ' fixed in the text and purgePosition as the offset.
                Dim strParams As String = "{""AcsEventCond"":{""searchID"":""1"",""searchResultPosition"":" & purgePosition & ",""maxResults"":30,""major"":5,""minor"":0,""startTime"":""" + startdate + """,""endTime"":""" + Enddate
                strParams = strParams & """}}"
                Try
                    ' Disposing the writer closes the request stream, which must happen before
                    ' GetResponse sends the request; an HTTP error status such as 401 makes
                    ' GetResponse throw a WebException, which reaches the Catch at the end.
                    Using streamWriter = New StreamWriter(request.GetRequestStream())
                        streamWriter.Write(strParams)
                        streamWriter.Flush()
                        streamWriter.Close()
                    End Using
                    Dim response = request.GetResponse()
                    Dim reader = New StreamReader(response.GetResponseStream())
                    Dim strResponse = reader.ReadToEnd()
                    response.Close()
                    Dim acsReply = JsonConvert.DeserializeObject(Of AcsEventObject)(strResponse)

                    ' Unlike getEventLog, these early exits close the command with 0 without
                    ' writing to the list box.
                    If acsReply Is Nothing Then
                        UpdateCommand(CmdID, 0)
                        Exit While
                    End If
                    If acsReply.AcsEvent Is Nothing Then
                        UpdateCommand(CmdID, 0)
                        Exit While
                    End If
                    Dim responseStatusStrg As String = acsReply.AcsEvent.responseStatusStrg
                    If responseStatusStrg.Equals("NO MATCH") Then
                        UpdateCommand(CmdID, 0)
                        Exit While
                    End If

                    For Each item In acsReply.AcsEvent.InfoList
                        Dim strworkcode As String = ProcessMinorType(item.major.ToString(), item.minor.ToString())
                        Dim dateCvt As String = item.time
                        Dim strEmpid As String = If(item.employeeNoString Is Nothing, "", item.employeeNoString)

                        ' Time handling is as in getEventLog: TimeInout drops the seconds when
                        ' UseSecound is False, while strTimeInout always keeps them and is used
                        ' for the photo, temperature and event-log rows.
                        dateCvt = ConvertDateRelog(item.time)
                        Dim oDate = DateTime.Parse(dateCvt, cien)
                        Dim TimeInout As Object
                        If UseSecound = False Then
                            TimeInout = oDate.ToString("yyyy-MM-dd HH:mm:00", cien)
                        Else
                            TimeInout = oDate.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        End If
                        Dim strTimeInout = oDate.ToString("yyyy-MM-dd HH:mm:ss", cien)
                        ' Each punch takes its own in/out mode from its label, with getEventLog's codes
                        ' (0 to 5, any other label 6), and its own temperature, which stays empty unless
                        ' set below.
                        status = Array.IndexOf({"check in", "check out", "break in", "break out", "overtime in", "overtime out"}, If(item.label, "").ToLower)
                        ' Array.IndexOf gives -1 for a label not in the list; status is a String,
                        ' so the test compares it with "-1" and replaces it with 6.
                        If status = "-1" Then status = 6
                        strTemperature = ""

                        ' A record with a picture URL gets a ZFP_ShowPhoto row and, when it has a
                        ' reading, a ZFM_Temperature row; both go through their own connection,
                        ' opened and closed for each record.
                        If (item.pictureURL & "") <> "" Then
                            ' The file name is the event time, employee number and device SN: a
                            ' record at 08:15:42 for employee E01 on device S1 ends in
                            ' _081542_E01_S1.jpg after the yyyyMMdd part.
                            Dim strFilepic = FilePath_Face & "\" & "Temperature" & "\" & "VisibleLightPic" & "\" & oDate.ToString("yyyyMMdd_HHmmss") & "_" & strEmpid & "_" & Machine.SN & ".jpg"
                            Dim strfile = oDate.ToString("yyyyMMdd_HHmmss") & "_" & strEmpid & "_" & Machine.SN & ".jpg"
                            Dim strPicFolder = FilePath_Face & "\" & "Temperature" & "\" & "VisibleLightPic"
                            ' IsInsideFolder checks that the built path still resolves under the
                            ' picture folder, so an employee number or SN holding path parts such
                            ' as ..\ cannot make Savepic write elsewhere; the ZFP_ShowPhoto row
                            ' below is written either way.
                            If IsInsideFolder(strPicFolder, strFilepic) Then
                                Savepic(item.pictureURL & "", username, pass, strFilepic)
                            End If
                            Dim con As New SqlClient.SqlConnection(sqlcon)
                            con.Open()
                            sqlStr = "insert into ZFP_ShowPhoto(SN,DateI,PersonCardID,PathFile,MachID) values(" & "'" & SqlQuote(Machine.SN) & "','" & strTimeInout & "','" & SqlQuote(strEmpid) & "" & "','" & SqlQuote(strfile) & "'," & Machine.MachID & ")"
                            Dim cmmd As New SqlClient.SqlCommand(sqlStr, con)
                            ' A new SqlCommand starts at the 30-second default timeout, so this
                            ' raises it to 180 seconds, while a timeout already above 60 is kept.
                            If cmmd.CommandTimeout <= 60 Then cmmd.CommandTimeout = 180
                            Try

                                ' A failed photo insert is swallowed and the record is still
                                ' processed.
                                cmmd.ExecuteNonQuery()

                            Catch ex As Exception

                            End Try
                            Dim mask = ""
                            ' A Nothing temperature compares equal to "" in VB string comparison,
                            ' so records without a reading skip this block and keep strTemperature
                            ' empty.
                            If item.currTemperature <> "" Then
                                ' After trimming and lowercasing, "Yes" gives With Mask, "No"
                                ' gives Without Mask, and anything else, empty included, gives
                                ' unknown.
                                If Trim(item.mask & "").TrimEnd("").ToLower() = "yes" Then
                                    mask = "With Mask"
                                ElseIf Trim(item.mask & "").TrimEnd("").ToLower() = "no" Then
                                    mask = "Without Mask"
                                Else
                                    mask = "unknown"
                                End If

                                ' CDbl parses the reading in the current culture and the number is
                                ' stored back as text, so "36.50" becomes "36.5" where the period
                                ' is the decimal separator; a non-numeric reading throws, and the
                                ' Catch at the end then stops the whole download with CmdReturn
                                ' 10.
                                strTemperature = CDbl(item.currTemperature)

                                ' One seven-value VALUES row in the order of the em list below;
                                ' the employee number and file name pass through SqlQuote, while
                                ' time, temperature and mask come from formatting or fixed
                                ' strings.
                                Dim Line = "(" & Machine.MachID & ",'" & strTimeInout & "','" & strworkcode.Trim() & "" & "' ,'" & SqlQuote(strEmpid) & "' ,'" & strTemperature & "' ,'" & SqlQuote(strfile) & "','" & mask & "')"


                                ' NOT EXISTS on PersonCardID, TimeInout and MachID keeps a
                                ' downloaded-again record from adding a second temperature row;
                                ' this insert runs per record, not in a batch like the punch rows.
                                sqlStr = "insert into ZFM_Temperature(MachID,TimeInout,LogName,PersonCardID,Temperature,TemperaturePic,Mask) " & _
                              "Select MachID,TimeInout,LogName,PersonCardID,Temperature,TemperaturePic,Mask FROM " & _
                              " ( Select * from (values " + Line + ") As em " & _
                              "(MachID,TimeInout,LogName,PersonCardID,Temperature,TemperaturePic,Mask)) As b" & _
                              " WHERE Not exists " & _
                              "(Select * from ZFM_Temperature where ZFM_Temperature.PersonCardID=b.PersonCardID" & _
                              " And  ZFM_Temperature.TimeInout=b.TimeInout And  ZFM_Temperature.MachID=b.MachID ) "
                                cmmd = New SqlClient.SqlCommand(sqlStr, con)
                                If cmmd.CommandTimeout <= 60 Then cmmd.CommandTimeout = 180
                                Try
                                    cmmd.ExecuteNonQuery()
                                Catch ex As Exception
                                End Try
                            End If
                            con.Close()
                        End If
                        ' strEmpid is raw here, so it is quoted at each use; the keys have the
                        ' same shapes as in getEventLog.
                        Dim strtime As String = Machine.MachID & ",'" & TimeInout & "','" & SqlQuote(strEmpid) & "'"
                        Dim strEventLog As String = Machine.MachID & ",'" & strTimeInout & "','" & strworkcode.Trim() & "' ,'" & SqlQuote(strEmpid) & "'"

                        Try
                            If (Trim(strEmpid & "")) <> "" And (strworkcode.Trim() = "FACE_VERIFY_PASS" Or strworkcode.Trim() = "MINOR_FACE_VERIFY_PASS" Or strworkcode.Trim() = "COMBINED_VERIFY_PASS" _
               Or strworkcode.Trim() = "FINGERPRINT_COMPARE_PASS" Or strworkcode.Trim() = "LEGAL_CARD_PASS" Or strworkcode.Trim() = "CARD_INVALID_PERIOD") Then
                                If Not ckLogTimeinout.Contains(strtime) Then
                                    ckLogTimeinout.Add(strtime, "")

                                    If sb.ToString().Length = 0 Then
                                        ' The Temperature value is the text set in the picture
                                        ' block above, or "" when the record had no picture URL or
                                        ' no reading.
                                        sb.AppendLine("('" & SqlQuote(strEmpid) & "'," & Machine.MachID & ",'" & TimeInout & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & strworkcode.Trim() & "" & "','" & strTemperature & "')")
                                    Else
                                        sb.AppendLine(",('" & SqlQuote(strEmpid) & "'," & Machine.MachID & ",'" & TimeInout & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & strworkcode.Trim() & "" & "','" & strTemperature & "')")
                                    End If
                                End If

                            End If

                        Catch ex As Exception
                        End Try

                        Try
                            If Not eventLogKeys.Contains(strEventLog) Then
                                eventLogKeys.Add(strEventLog, "")
                                If sb_Evenlog.ToString().Length = 0 Then
                                    sb_Evenlog.AppendLine("(" & strEventLog & ")")
                                Else
                                    sb_Evenlog.AppendLine(",(" & strEventLog & ")")
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    Dim nextPosition As Integer = 0
                    nextPosition = purgePosition
                    Dim numOfMatched As Integer = acsReply.AcsEvent.numOfMatches
                    nextPosition += numOfMatched
                    purgePosition = nextPosition.ToString()
                    System.Windows.Forms.Application.DoEvents()
                    ' The end-of-download rules match getEventLog: OK, or MORE with fewer than 30
                    ' records, saves and closes with 0, and a full MORE page loops.
                    If acsReply.AcsEvent.responseStatusStrg.Equals("OK") Then
                        Main.WriteText_To_Listbox("Save EventLog : " & sb_Evenlog.ToString())
                        Save_attLog()
                        Save_Eventlog()
                        Main.WriteText_To_Listbox("OK Total : " & purgePosition)
                        ckLogTimeinout.Clear()
                        eventLogKeys.Clear()
                        UpdateCommand(CmdID, 0)
                        Exit While
                    ElseIf acsReply.AcsEvent.responseStatusStrg.Equals("MORE") Then
                        If numOfMatched < 30 Then
                            Main.WriteText_To_Listbox("Save EventLog : " & sb_Evenlog.ToString())
                            Save_attLog()
                            Save_Eventlog()
                            Main.WriteText_To_Listbox("OK Total : " & purgePosition)
                            ckLogTimeinout.Clear()
                            eventLogKeys.Clear()
                            UpdateCommand(CmdID, 0)
                            Exit While
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure, from the request, the parse, a record or a save, is logged with
                    ' its stack trace and closes the command with CmdReturn 10; rows gathered in
                    ' sb are dropped, while photo and temperature rows already inserted stay.
                    Main.WriteText_To_Listbox(ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
                    UpdateCommand(CmdID, 10)
                    Exit While
                End Try
            End While
        End SyncLock
    End Sub
    ''' <summary>
    ''' Fetches the picture at url with the given credentials and writes its bytes to pathphoto,
    ''' replacing any file already there. The whole body is copied into memory before writing; any
    ''' network, HTTP or file error is swallowed, so the caller cannot tell whether a file was
    ''' written.
    ''' </summary>
    Public Sub Savepic(ByVal url As String, ByVal username As String, ByVal pass As String, ByVal pathphoto As String)

        Try

            Dim request As WebRequest = WebRequest.Create(url)

            request.Method = "GET"
            request.ContentType = "application/json"
            request.Headers.Add("Accept-Encoding", "gzip, deflate, br")

            request.Credentials = New NetworkCredential(username, pass)


            Dim response As WebResponse = request.GetResponse()

            Dim data As Stream = response.GetResponseStream()
            Dim buffer As MemoryStream = New MemoryStream()
            response.GetResponseStream().CopyTo(buffer)
            Dim photoBytes As Byte() = buffer.ToArray()
            response.Close()
            File.WriteAllBytes(pathphoto, photoBytes)


        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Closes a command by stamping CmdOverTime and storing CmdReturn. Val turns non-numeric input
    ''' into 0, so a bad cmd_id updates the row with Cmd_ID 0 instead of throwing.
    ''' </summary>
    Public Sub UpdateCommand(ByVal cmd_id As String, ByVal CmdReturn As String)
        Dim Con As New SqlClient.SqlConnection(sqlcon)
        Con.Open()
        Try
            ' Val reads only the leading number, so "12abc" gives 12 and "" gives 0. The
            ' connection is opened before the Try, so a failure to open reaches the caller.
            sqlStr = "update ZFP_CommanManchine set CmdOverTime = getdate() " & _
                    ",CmdReturn=" & Val(CmdReturn & "") & _
                    " Where Cmd_ID=" & Val(cmd_id & "")


            Dim cmmd As New SqlClient.SqlCommand(sqlStr, Con)
            cmmd.ExecuteNonQuery()

        Catch ex As Exception

        End Try
        Con.Close()
        Con.Dispose()

    End Sub

    ''' <summary>
    ''' Re-queues a failed command at most three times, counting attempts in ZFP_TmpRelog.no_.
    ''' Clearing CmdTransTime, CmdOverTime and CmdReturn makes the row match getDataRelog's
    ''' CmdTransTime-is-null filter again. First failure: no tracker row, so no_ is set to 1 and the
    ''' command re-queued; second and third raise no_ to 2 and 3 and re-queue; the fourth computes 4
    ''' and leaves the command closed.
    ''' </summary>
    Public Sub ReInsertCommand(ByVal cmd_id As String)
        Dim MyAdo As New Mydata(adoConn, "", "")
        Dim MyData As New DataSet
        Try
            MyData.Tables("ZFP_TmpRelog").Clear()
        Catch ex As Exception
        End Try
        sqlStr = "SELECT * FROM ZFP_TmpRelog Where Cmd_ID='" & SqlQuote(cmd_id) & "'  "

        MyAdo.GetDataset(MyData, sqlStr, "ZFP_TmpRelog", False)

        Dim ExcuteSql As New connExecute(0)
        ExcuteSql.Open()
        If MyData.Tables("ZFP_TmpRelog").Rows.Count <> 0 Then
            ' Only the first matching tracker row is read; a null no_ reads as 0 through Val, so
            ' the count becomes 1.
            Dim No As Integer = Val(MyData.Tables("ZFP_TmpRelog").Rows(0).Item("no_") & "") + 1
            ' At 4 or more nothing is changed, so the command keeps the CmdOverTime and CmdReturn
            ' that UpdateCommand set just before.
            If No <= 3 Then
                Try
                    ExcuteSql.sqlStr = "update ZFP_TmpRelog set no_=" & No & _
                   " where  Cmd_ID= " & Val(cmd_id & "") & " "
                    ExcuteSql.cmdConnection()

                    ExcuteSql.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                Try
                    ExcuteSql.sqlStr = "update ZFP_CommanManchine set CmdTransTime=NULL," & _
                       "CmdOverTime=NULL,CmdReturn=NULL" & _
                       " where Cmd_ID= " & Val(cmd_id & "") & " "
                    ExcuteSql.cmdConnection()

                    ExcuteSql.ExecuteNonQuery()
                Catch ex As Exception

                End Try
            End If
        Else
            ' No tracker row means this is the first failure: the row is created with no_ 1 and
            ' the command goes back in the queue at once.
            Try
                ExcuteSql.sqlStr = "INSERT INTO ZFP_TmpRelog(Cmd_ID,no_) values(" & Val(cmd_id & "") & ",1) "
                ExcuteSql.cmdConnection()

                ExcuteSql.ExecuteNonQuery()
            Catch ex As Exception

            End Try
            Try
                ExcuteSql.sqlStr = "update ZFP_CommanManchine set CmdTransTime=NULL," & _
                   "CmdOverTime=NULL,CmdReturn=NULL" & _
                   " where Cmd_ID= " & Val(cmd_id & "") & " "
                ExcuteSql.cmdConnection()

                ExcuteSql.ExecuteNonQuery()
            Catch ex As Exception

            End Try
        End If
        ExcuteSql.Close()
    End Sub
    ''' <summary>
    ''' Inserts all rows gathered in sb into ZFP_TimeInOut with one statement, skipping rows whose
    ''' PersonCardID, TimeInout and MachID already exist; ID_TimeInout is read from the VALUES list
    ''' only for ORDER BY and is not inserted. An empty sb sends nothing. The local sqlStr keeps
    ''' this statement out of the outer sqlStr used by the other methods.
    ''' </summary>
    Public Function Save_attLog() As Boolean
        If sb.ToString.Length <> 0 Then
            Dim sqlStr As String
            Dim con As New SqlClient.SqlConnection(sqlcon)
            con.Open()
            Try
                ' A SQL error closes the connection and goes on to the caller, so the command is
                ' closed as failed (10) and not as done with CmdReturn 0.
                sqlStr = "INSERT into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature) " +
                        " SELECT  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature" +
                        " FROM  ( select * from (values " + sb.ToString() + ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature )) as b " +
                        "WHERE not exists (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and " +
                        " ZFP_TimeInOut.TimeInout=b.TimeInout and " +
                        " ZFP_TimeInOut.MachID=b.MachID ) order by b.ID_TimeInout"

                ' Runs with the default command timeout, unlike the photo and temperature inserts,
                ' which raise theirs to 180 seconds.
                Dim cmmd As New SqlClient.SqlCommand(sqlStr, con)
                cmmd.ExecuteNonQuery()
            Catch ex As Exception
                con.Close()
                Throw
            End Try
            con.Close()
        End If
    End Function
    ''' <summary>
    ''' Inserts the sb_Evenlog rows into ZFP_Evenlog with one statement. A row is skipped when a
    ''' stored row has the same LogName, TimeInout and MachID; PersonCardID is not part of that
    ''' test, so a later batch row for another person with the same event, time and machine as a
    ''' stored row is dropped. Errors close the connection and are rethrown, as in Save_attLog.
    ''' </summary>
    Public Function Save_Eventlog() As Boolean
        If sb_Evenlog.ToString.Length <> 0 Then
            Dim sqlStr As String
            Dim con As New SqlClient.SqlConnection(sqlcon)
            con.Open()
            Try
                sqlStr = "INSERT into ZFP_Evenlog(MachID,TimeInout,LogName,PersonCardID) " +
                        " SELECT  MachID,TimeInout,LogName,PersonCardID" +
                        " FROM  ( select * from (values " + sb_Evenlog.ToString() + ") as em (MachID,TimeInout,LogName,PersonCardID)) as b " +
                        "WHERE not exists (select * from ZFP_Evenlog where ZFP_Evenlog.LogName=b.LogName and " +
                        " ZFP_Evenlog.TimeInout=b.TimeInout and " +
                        " ZFP_Evenlog.MachID=b.MachID ) order by b.TimeInout"

                Dim cmmd As New SqlClient.SqlCommand(sqlStr, con)
                cmmd.ExecuteNonQuery()
            Catch ex As Exception
                con.Close()
                Throw
            End Try
            con.Close()
        End If
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal: a'b becomes a''b;
    ''' Nothing becomes "" through the &amp; "" concatenation.
    ''' </summary>
    Private Function SqlQuote(ByVal value As String) As String
        Return (value & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' True when filePath, fully resolved, lies under folder. A separator is appended to the folder
    ''' first, so folder C:\pics does not accept C:\pics2\x.jpg; case is ignored, and any path
    ''' error, such as illegal characters, returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal folder As String, ByVal filePath As String) As Boolean
        Try
            Dim baseDir As String = Path.GetFullPath(folder)
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseDir &= Path.DirectorySeparatorChar
            Return Path.GetFullPath(filePath).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Names the major type from its decimal text: "1" Alarm, "2" Exception, "3" Operation, "5"
    ''' Event; any other text, e.g. "4" or "", gives Unknown.
    ''' </summary>
    Private Function ProcessMajorType(dwMajor As String) As String
        Dim strMajorType As String = Nothing

        Select Case dwMajor
            Case "1"
                strMajorType = "Alarm"
                Exit Select
            Case "2"
                strMajorType = "Exception"
                Exit Select
            Case "3"
                strMajorType = "Operation"
                Exit Select
            Case "5"
                strMajorType = "Event"
                Exit Select
            Case Else
                strMajorType = "Unknown"
                Exit Select
        End Select

        Return strMajorType
    End Function

    ''' <summary>
    ''' Parses both codes as integers, with text that cannot be parsed becoming 0, and hands the
    ''' minor code to the map for the major group named by the CHCNetSDK constants; a major outside
    ''' those four gives Unknown. Each map returns a fixed name for a known code and lowercase hex
    ''' digits otherwise.
    ''' </summary>
    Friend Function ProcessMinorType(dwMajor As String, dwMinor As String) As String
        Dim strMinorType As String = Nothing

        Dim major As Integer = 0
        Dim minor As Integer = 0
        Int32.TryParse(dwMajor, major)
        Int32.TryParse(dwMinor, minor)
        Select Case major
            Case CHCNetSDK.MAJOR_ALARM
                strMinorType = AlarmMinorTypeMap(minor)
                Exit Select
            Case CHCNetSDK.MAJOR_EXCEPTION
                strMinorType = ExceptionMinorTypeMap(minor)
                Exit Select
            Case CHCNetSDK.MAJOR_OPERATION
                strMinorType = OperationMinorTypeMap(minor)
                Exit Select
            Case CHCNetSDK.MAJOR_EVENT
                strMinorType = EventMinorTypeMap(minor)
                Exit Select
            Case Else
                strMinorType = "Unknown"
                Exit Select
        End Select

        Return strMinorType
    End Function

    ''' <summary>
    ''' Known alarm minor codes map to fixed names; any other code comes back as lowercase hex
    ''' without a prefix, e.g. &amp;H420 gives "420" and 1100 gives "44c".
    ''' </summary>
    Friend Function AlarmMinorTypeMap(dwMinor As Integer) As String
        Dim strMinorType As String = Nothing
        Select Case dwMinor
            Case &H400
                strMinorType = "ALARMIN_SHORT_CIRCUIT"
                Exit Select
            Case &H401
                strMinorType = "ALARMIN_BROKEN_CIRCUIT"
                Exit Select
            Case &H402
                strMinorType = "ALARMIN_EXCEPTION"
                Exit Select
            Case &H403
                strMinorType = "ALARMIN_RESUME"
                Exit Select
            Case &H404
                strMinorType = "HOST_DESMANTLE_ALARM"
                Exit Select
            Case &H405
                strMinorType = "HOST_DESMANTLE_RESUME"
                Exit Select
            Case &H406
                strMinorType = "CARD_READER_DESMANTLE_ALARM"
                Exit Select
            Case &H407
                strMinorType = "CARD_READER_DESMANTLE_RESUME"
                Exit Select
            Case &H408
                strMinorType = "CASE_SENSOR_ALARM"
                Exit Select
            Case &H409
                strMinorType = "CASE_SENSOR_RESUME"
                Exit Select
            Case &H40A
                strMinorType = "STRESS_ALARM"
                Exit Select
            Case &H40B
                strMinorType = "OFFLINE_ECENT_NEARLY_FULL"
                Exit Select
            Case &H40C
                strMinorType = "CARD_MAX_AUTHENTICATE_FAIL"
                Exit Select
            Case &H40D
                strMinorType = "SD_CARD_FULL"
                Exit Select
            Case &H40E
                strMinorType = "LINKAGE_CAPTURE_PIC"
                Exit Select
            Case &H40F
                strMinorType = "SECURITY_MODULE_DESMANTLE_ALARM"
                Exit Select
            Case &H410
                strMinorType = "SECURITY_MODULE_DESMANTLE_RESUME"
                Exit Select
            Case &H411
                strMinorType = "POS_START_ALARM"
                Exit Select
            Case &H412
                strMinorType = "POS_END_ALARM"
                Exit Select
            Case &H413
                strMinorType = "FACE_IMAGE_QUALITY_LOW"
                Exit Select
            Case &H414
                strMinorType = "FINGE_RPRINT_QUALITY_LOW"
                Exit Select
            Case &H415
                strMinorType = "FIRE_IMPORT_SHORT_CIRCUIT"
                Exit Select
            Case &H416
                strMinorType = "FIRE_IMPORT_BROKEN_CIRCUIT"
                Exit Select
            Case &H417
                strMinorType = "FIRE_IMPORT_RESUME"
                Exit Select
            Case &H418
                strMinorType = "FIRE_BUTTON_TRIGGER"
                Exit Select
            Case &H419
                strMinorType = "FIRE_BUTTON_RESUME"
                Exit Select
            Case &H41A
                strMinorType = "MAINTENANCE_BUTTON_TRIGGER"
                Exit Select
            Case &H41B
                strMinorType = "MAINTENANCE_BUTTON_RESUME"
                Exit Select
            Case &H41C
                strMinorType = "EMERGENCY_BUTTON_TRIGGER"
                Exit Select
            Case &H41D
                strMinorType = "EMERGENCY_BUTTON_RESUME"
                Exit Select
            Case &H41E
                strMinorType = "DISTRACT_CONTROLLER_ALARM"
                Exit Select
            Case &H41F
                strMinorType = "DISTRACT_CONTROLLER_RESUME"
                Exit Select
            Case &H422
                strMinorType = "CHANNEL_CONTROLLER_DESMANTLE_ALARM"
                Exit Select
            Case &H423
                strMinorType = "CHANNEL_CONTROLLER_DESMANTLE_RESUME"
                Exit Select
            Case &H424
                strMinorType = "CHANNEL_CONTROLLER_FIRE_IMPORT_ALARM"
                Exit Select
            Case &H425
                strMinorType = "CHANNEL_CONTROLLER_FIRE_IMPORT_RESUME"
                Exit Select
            Case &H440
                strMinorType = "PRINTER_OUT_OF_PAPER"
                Exit Select
            Case &H442
                strMinorType = "LEGAL_EVENT_NEARLY_FULL"
                Exit Select
            Case Else
                strMinorType = Convert.ToString(dwMinor, 16)
                Exit Select
        End Select

        Return strMinorType
    End Function

    ''' <summary>
    ''' Same pattern for exception minor codes; codes in the gap between &amp;H27 and &amp;H3A fall
    ''' to the hex form, so &amp;H30 gives "30".
    ''' </summary>
    Friend Function ExceptionMinorTypeMap(dwMinor As Integer) As String
        Dim strMinorType As String = Nothing
        Select Case dwMinor
            Case &H27
                strMinorType = "NET_BROKEN"
                Exit Select
            Case &H3A
                strMinorType = "RS485_DEVICE_ABNORMAL"
                Exit Select
            Case &H3B
                strMinorType = "RS485_DEVICE_REVERT"
                Exit Select
            Case &H400
                strMinorType = "DEV_POWER_ON"
                Exit Select
            Case &H401
                strMinorType = "DEV_POWER_OFF"
                Exit Select
            Case &H402
                strMinorType = "WATCH_DOG_RESET"
                Exit Select
            Case &H403
                strMinorType = "LOW_BATTERY"
                Exit Select
            Case &H404
                strMinorType = "BATTERY_RESUME"
                Exit Select
            Case &H405
                strMinorType = "AC_OFF"
                Exit Select
            Case &H406
                strMinorType = "AC_RESUME"
                Exit Select
            Case &H407
                strMinorType = "NET_RESUME"
                Exit Select
            Case &H408
                strMinorType = "FLASH_ABNORMAL"
                Exit Select
            Case &H409
                strMinorType = "CARD_READER_OFFLINE"
                Exit Select
            Case &H40A
                strMinorType = "CARD_READER_RESUME"
                Exit Select
            Case &H40B
                strMinorType = "INDICATOR_LIGHT_OFF"
                Exit Select
            Case &H40C
                strMinorType = "INDICATOR_LIGHT_RESUME"
                Exit Select
            Case &H40D
                strMinorType = "CHANNEL_CONTROLLER_OFF"
                Exit Select
            Case &H40E
                strMinorType = "CHANNEL_CONTROLLER_RESUME"
                Exit Select
            Case &H40F
                strMinorType = "SECURITY_MODULE_OFF"
                Exit Select
            Case &H410
                strMinorType = "SECURITY_MODULE_RESUME"
                Exit Select
            Case &H411
                strMinorType = "BATTERY_ELECTRIC_LOW"
                Exit Select
            Case &H412
                strMinorType = "BATTERY_ELECTRIC_RESUME"
                Exit Select
            Case &H413
                strMinorType = "LOCAL_CONTROL_NET_BROKEN"
                Exit Select
            Case &H414
                strMinorType = "LOCAL_CONTROL_NET_RSUME"
                Exit Select
            Case &H415
                strMinorType = "MASTER_RS485_LOOPNODE_BROKEN"
                Exit Select
            Case &H416
                strMinorType = "MASTER_RS485_LOOPNODE_RESUME"
                Exit Select
            Case &H417
                strMinorType = "LOCAL_CONTROL_OFFLINE"
                Exit Select
            Case &H418
                strMinorType = "LOCAL_CONTROL_RESUME"
                Exit Select
            Case &H419
                strMinorType = "LOCAL_DOWNSIDE_RS485_LOOPNODE_BROKEN"
                Exit Select
            Case &H41A
                strMinorType = "LOCAL_DOWNSIDE_RS485_LOOPNODE_RESUME"
                Exit Select
            Case &H41B
                strMinorType = "DISTRACT_CONTROLLER_ONLINE"
                Exit Select
            Case &H41C
                strMinorType = "DISTRACT_CONTROLLER_OFFLINE"
                Exit Select
            Case &H41D
                strMinorType = "ID_CARD_READER_NOT_CONNECT"
                Exit Select
            Case &H41E
                strMinorType = "ID_CARD_READER_RESUME"
                Exit Select
            Case &H41F
                strMinorType = "FINGER_PRINT_MODULE_NOT_CONNECT"
                Exit Select
            Case &H420
                strMinorType = "FINGER_PRINT_MODULE_RESUME"
                Exit Select
            Case &H421
                strMinorType = "CAMERA_NOT_CONNECT"
                Exit Select
            Case &H422
                strMinorType = "CAMERA_RESUME"
                Exit Select
            Case &H423
                strMinorType = "COM_NOT_CONNECT"
                Exit Select
            Case &H424
                strMinorType = "COM_RESUME"
                Exit Select
            Case &H425
                strMinorType = "DEVICE_NOT_AUTHORIZE"
                Exit Select
            Case &H426
                strMinorType = "PEOPLE_AND_ID_CARD_DEVICE_ONLINE"
                Exit Select
            Case &H427
                strMinorType = "PEOPLE_AND_ID_CARD_DEVICE_OFFLINE"
                Exit Select
            Case &H428
                strMinorType = "LOCAL_LOGIN_LOCK"
                Exit Select
            Case &H429
                strMinorType = "LOCAL_LOGIN_UNLOCK"
                Exit Select
            Case &H42A
                strMinorType = "SUBMARINEBACK_COMM_BREAK"
                Exit Select
            Case &H42B
                strMinorType = "SUBMARINEBACK_COMM_RESUME"
                Exit Select
            Case &H42C
                strMinorType = "MOTOR_SENSOR_EXCEPTION"
                Exit Select
            Case &H42D
                strMinorType = "CAN_BUS_EXCEPTION"
                Exit Select
            Case &H42E
                strMinorType = "CAN_BUS_RESUME"
                Exit Select
            Case &H42F
                strMinorType = "GATE_TEMPERATURE_OVERRUN"
                Exit Select
            Case &H430
                strMinorType = "IR_EMITTER_EXCEPTION"
                Exit Select
            Case &H431
                strMinorType = "IR_EMITTER_RESUME"
                Exit Select
            Case &H432
                strMinorType = "LAMP_BOARD_COMM_EXCEPTION"
                Exit Select
            Case &H433
                strMinorType = "LAMP_BOARD_COMM_RESUME"
                Exit Select
            Case &H434
                strMinorType = "IR_ADAPTOR_COMM_EXCEPTION"
                Exit Select
            Case &H435
                strMinorType = "IR_ADAPTOR_COMM_RESUME"
                Exit Select
            Case &H436
                strMinorType = "PRINTER_ONLINE"
                Exit Select
            Case &H437
                strMinorType = "PRINTER_OFFLINE"
                Exit Select
            Case &H438
                strMinorType = "4G_MOUDLE_ONLINE"
                Exit Select
            Case &H439
                strMinorType = "4G_MOUDLE_OFFLINE"
                Exit Select
            Case Else
                strMinorType = Convert.ToString(dwMinor, 16)
                Exit Select
        End Select

        Return strMinorType
    End Function

    ''' <summary>
    ''' Same pattern for operation minor codes; a code between listed ones, such as &amp;H72,
    ''' returns "72".
    ''' </summary>
    Friend Function OperationMinorTypeMap(dwMinor As Integer) As String
        Dim strMinorType As String = Nothing
        Select Case dwMinor
            Case &H5A
                strMinorType = "LOCAL_UPGRADE"
                Exit Select
            Case &H70
                strMinorType = "REMOTE_LOGIN"
                Exit Select
            Case &H71
                strMinorType = "REMOTE_LOGOUT"
                Exit Select
            Case &H79
                strMinorType = "REMOTE_ARM"
                Exit Select
            Case &H7A
                strMinorType = "REMOTE_DISARM"
                Exit Select
            Case &H7B
                strMinorType = "REMOTE_REBOOT"
                Exit Select
            Case &H7E
                strMinorType = "REMOTE_UPGRADE"
                Exit Select
            Case &H86
                strMinorType = "REMOTE_CFGFILE_OUTPUT"
                Exit Select
            Case &H87
                strMinorType = "REMOTE_CFGFILE_INTPUT"
                Exit Select
            Case &HD6
                strMinorType = "REMOTE_ALARMOUT_OPEN_MAN"
                Exit Select
            Case &HD7
                strMinorType = "REMOTE_ALARMOUT_CLOSE_MAN"
                Exit Select
            Case &H400
                strMinorType = "REMOTE_OPEN_DOOR"
                Exit Select
            Case &H401
                strMinorType = "REMOTE_CLOSE_DOOR"
                Exit Select
            Case &H402
                strMinorType = "REMOTE_ALWAYS_OPEN"
                Exit Select
            Case &H403
                strMinorType = "REMOTE_ALWAYS_CLOSE"
                Exit Select
            Case &H404
                strMinorType = "REMOTE_CHECK_TIME"
                Exit Select
            Case &H405
                strMinorType = "NTP_CHECK_TIME"
                Exit Select
            Case &H406
                strMinorType = "REMOTE_CLEAR_CARD"
                Exit Select
            Case &H407
                strMinorType = "REMOTE_RESTORE_CFG"
                Exit Select
            Case &H408
                strMinorType = "ALARMIN_ARM"
                Exit Select
            Case &H409
                strMinorType = "ALARMIN_DISARM"
                Exit Select
            Case &H40A
                strMinorType = "LOCAL_RESTORE_CFG"
                Exit Select
            Case &H40B
                strMinorType = "REMOTE_CAPTURE_PIC"
                Exit Select
            Case &H40C
                strMinorType = "MOD_NET_REPORT_CFG"
                Exit Select
            Case &H40D
                strMinorType = "MOD_GPRS_REPORT_PARAM"
                Exit Select
            Case &H40E
                strMinorType = "MOD_REPORT_GROUP_PARAM"
                Exit Select
            Case &H40F
                strMinorType = "UNLOCK_PASSWORD_OPEN_DOOR"
                Exit Select
            Case &H410
                strMinorType = "AUTO_RENUMBER"
                Exit Select
            Case &H411
                strMinorType = "AUTO_COMPLEMENT_NUMBER"
                Exit Select
            Case &H412
                strMinorType = "NORMAL_CFGFILE_INPUT"
                Exit Select
            Case &H413
                strMinorType = "NORMAL_CFGFILE_OUTTPUT"
                Exit Select
            Case &H414
                strMinorType = "CARD_RIGHT_INPUT"
                Exit Select
            Case &H415
                strMinorType = "CARD_RIGHT_OUTTPUT"
                Exit Select
            Case &H416
                strMinorType = "LOCAL_USB_UPGRADE"
                Exit Select
            Case &H417
                strMinorType = "REMOTE_VISITOR_CALL_LADDER"
                Exit Select
            Case &H418
                strMinorType = "REMOTE_HOUSEHOLD_CALL_LADDER"
                Exit Select
            Case &H419
                strMinorType = "REMOTE_ACTUAL_GUARD"
                Exit Select
            Case &H41A
                strMinorType = "REMOTE_ACTUAL_UNGUARD"
                Exit Select
            Case &H41B
                strMinorType = "REMOTE_CONTROL_NOT_CODE_OPER_FAILED"
                Exit Select
            Case &H41C
                strMinorType = "REMOTE_CONTROL_CLOSE_DOOR"
                Exit Select
            Case &H41D
                strMinorType = "REMOTE_CONTROL_OPEN_DOOR"
                Exit Select
            Case &H41E
                strMinorType = "REMOTE_CONTROL_ALWAYS_OPEN_DOOR"
                Exit Select
            Case Else
                strMinorType = Convert.ToString(dwMinor, 16)
                Exit Select
        End Select

        Return strMinorType
    End Function

    ''' <summary>
    ''' Same pattern for event minor codes. Five of its names, LEGAL_CARD_PASS (&amp;H1),
    ''' CARD_INVALID_PERIOD (&amp;H7), FINGERPRINT_COMPARE_PASS (&amp;H26), FACE_VERIFY_PASS
    ''' (&amp;H4B) and COMBINED_VERIFY_PASS (&amp;H99), are in the list the download loops accept as
    ''' punches, so renaming them changes which events reach ZFP_TimeInOut. Unlisted codes such as
    ''' &amp;H6A return "6a".
    ''' </summary>
    Friend Function EventMinorTypeMap(dwMinor As Integer) As String
        Dim strMinorType As String = Nothing
        Select Case dwMinor
            Case &H1
                strMinorType = "LEGAL_CARD_PASS"
                Exit Select
            Case &H2
                strMinorType = "CARD_AND_PSW_PASS"
                Exit Select
            Case &H3
                strMinorType = "CARD_AND_PSW_FAIL"
                Exit Select
            Case &H4
                strMinorType = "CARD_AND_PSW_TIMEOUT"
                Exit Select
            Case &H5
                strMinorType = "CARD_AND_PSW_OVER_TIME"
                Exit Select
            Case &H6
                strMinorType = "CARD_NO_RIGHT"
                Exit Select
            Case &H7
                strMinorType = "CARD_INVALID_PERIOD"
                Exit Select
            Case &H8
                strMinorType = "CARD_OUT_OF_DATE"
                Exit Select
            Case &H9
                strMinorType = "INVALID_CARD"
                Exit Select
            Case &HA
                strMinorType = "ANTI_SNEAK_FAIL"
                Exit Select
            Case &HB
                strMinorType = "INTERLOCK_DOOR_NOT_CLOSE"
                Exit Select
            Case &HC
                strMinorType = "NOT_BELONG_MULTI_GROUP"
                Exit Select
            Case &HD
                strMinorType = "INVALID_MULTI_VERIFY_PERIOD"
                Exit Select
            Case &HE
                strMinorType = "MULTI_VERIFY_SUPER_RIGHT_FAIL"
                Exit Select
            Case &HF
                strMinorType = "MULTI_VERIFY_REMOTE_RIGHT_FAIL"
                Exit Select
            Case &H10
                strMinorType = "MULTI_VERIFY_SUCCESS"
                Exit Select
            Case &H11
                strMinorType = "LEADER_CARD_OPEN_BEGIN"
                Exit Select
            Case &H12
                strMinorType = "LEADER_CARD_OPEN_END"
                Exit Select
            Case &H13
                strMinorType = "ALWAYS_OPEN_BEGIN"
                Exit Select
            Case &H14
                strMinorType = "ALWAYS_OPEN_END"
                Exit Select
            Case &H15
                strMinorType = "LOCK_OPEN"
                Exit Select
            Case &H16
                strMinorType = "LOCK_CLOSE"
                Exit Select
            Case &H17
                strMinorType = "DOOR_BUTTON_PRESS"
                Exit Select
            Case &H18
                strMinorType = "DOOR_BUTTON_RELEASE"
                Exit Select
            Case &H19
                strMinorType = "DOOR_OPEN_NORMAL"
                Exit Select
            Case &H1A
                strMinorType = "DOOR_CLOSE_NORMAL"
                Exit Select
            Case &H1B
                strMinorType = "DOOR_OPEN_ABNORMAL"
                Exit Select
            Case &H1C
                strMinorType = "DOOR_OPEN_TIMEOUT"
                Exit Select
            Case &H1D
                strMinorType = "ALARMOUT_ON"
                Exit Select
            Case &H1E
                strMinorType = "ALARMOUT_OFF"
                Exit Select
            Case &H1F
                strMinorType = "ALWAYS_CLOSE_BEGIN"
                Exit Select
            Case &H20
                strMinorType = "ALWAYS_CLOSE_END"
                Exit Select
            Case &H21
                strMinorType = "MULTI_VERIFY_NEED_REMOTE_OPEN"
                Exit Select
            Case &H22
                strMinorType = "MULTI_VERIFY_SUPERPASSWD_VERIFY_SUCCESS"
                Exit Select
            Case &H23
                strMinorType = "MULTI_VERIFY_REPEAT_VERIFY"
                Exit Select
            Case &H24
                strMinorType = "MULTI_VERIFY_TIMEOUT"
                Exit Select
            Case &H25
                strMinorType = "DOORBELL_RINGING"
                Exit Select
            Case &H26
                strMinorType = "FINGERPRINT_COMPARE_PASS"
                Exit Select
            Case &H27
                strMinorType = "FINGERPRINT_COMPARE_FAIL"
                Exit Select
            Case &H28
                strMinorType = "CARD_FINGERPRINT_VERIFY_PASS"
                Exit Select
            Case &H29
                strMinorType = "CARD_FINGERPRINT_VERIFY_FAIL"
                Exit Select
            Case &H2A
                strMinorType = "CARD_FINGERPRINT_VERIFY_TIMEOUT"
                Exit Select
            Case &H2B
                strMinorType = "CARD_FINGERPRINT_PASSWD_VERIFY_PASS"
                Exit Select
            Case &H2C
                strMinorType = "CARD_FINGERPRINT_PASSWD_VERIFY_FAIL"
                Exit Select
            Case &H2D
                strMinorType = "CARD_FINGERPRINT_PASSWD_VERIFY_TIMEOUT"
                Exit Select
            Case &H2E
                strMinorType = "FINGERPRINT_PASSWD_VERIFY_PASS"
                Exit Select
            Case &H2F
                strMinorType = "FINGERPRINT_PASSWD_VERIFY_FAIL"
                Exit Select
            Case &H30
                strMinorType = "FINGERPRINT_PASSWD_VERIFY_TIMEOUT"
                Exit Select
            Case &H31
                strMinorType = "FINGERPRINT_INEXISTENCE"
                Exit Select
            Case &H32
                strMinorType = "CARD_PLATFORM_VERIFY"
                Exit Select
            Case &H33
                strMinorType = "CALL_CENTER"
                Exit Select
            Case &H34
                strMinorType = "FIRE_RELAY_TURN_ON_DOOR_ALWAYS_OPEN"
                Exit Select
            Case &H35
                strMinorType = "FIRE_RELAY_RECOVER_DOOR_RECOVER_NORMAL"
                Exit Select
            Case &H36
                strMinorType = "FACE_AND_FP_VERIFY_PASS"
                Exit Select
            Case &H37
                strMinorType = "FACE_AND_FP_VERIFY_FAIL"
                Exit Select
            Case &H38
                strMinorType = "FACE_AND_FP_VERIFY_TIMEOUT"
                Exit Select
            Case &H39
                strMinorType = "FACE_AND_PW_VERIFY_PASS"
                Exit Select
            Case &H3A
                strMinorType = "FACE_AND_PW_VERIFY_FAIL"
                Exit Select
            Case &H3B
                strMinorType = "FACE_AND_PW_VERIFY_TIMEOUT"
                Exit Select
            Case &H3C
                strMinorType = "FACE_AND_CARD_VERIFY_PASS"
                Exit Select
            Case &H3D
                strMinorType = "FACE_AND_CARD_VERIFY_FAIL"
                Exit Select
            Case &H3E
                strMinorType = "FACE_AND_CARD_VERIFY_TIMEOUT"
                Exit Select
            Case &H3F
                strMinorType = "FACE_AND_PW_AND_FP_VERIFY_PASS"
                Exit Select
            Case &H40
                strMinorType = "FACE_AND_PW_AND_FP_VERIFY_FAIL"
                Exit Select
            Case &H41
                strMinorType = "FACE_AND_PW_AND_FP_VERIFY_TIMEOUT"
                Exit Select
            Case &H42
                strMinorType = "FACE_CARD_AND_FP_VERIFY_PASS"
                Exit Select
            Case &H43
                strMinorType = "FACE_CARD_AND_FP_VERIFY_FAIL"
                Exit Select
            Case &H44
                strMinorType = "FACE_CARD_AND_FP_VERIFY_TIMEOUT"
                Exit Select
            Case &H45
                strMinorType = "EMPLOYEENO_AND_FP_VERIFY_PASS"
                Exit Select
            Case &H46
                strMinorType = "EMPLOYEENO_AND_FP_VERIFY_FAIL"
                Exit Select
            Case &H47
                strMinorType = "EMPLOYEENO_AND_FP_VERIFY_TIMEOUT"
                Exit Select
            Case &H48
                strMinorType = "EMPLOYEENO_AND_FP_AND_PW_VERIFY_PASS"
                Exit Select
            Case &H49
                strMinorType = "EMPLOYEENO_AND_FP_AND_PW_VERIFY_FAIL"
                Exit Select
            Case &H4A
                strMinorType = "EMPLOYEENO_AND_FP_AND_PW_VERIFY_TIMEOUT"
                Exit Select
            Case &H4B
                strMinorType = "FACE_VERIFY_PASS"
                Exit Select
            Case &H4C
                strMinorType = "FACE_VERIFY_FAIL"
                Exit Select
            Case &H4D
                strMinorType = "EMPLOYEENO_AND_FACE_VERIFY_PASS"
                Exit Select
            Case &H4E
                strMinorType = "EMPLOYEENO_AND_FACE_VERIFY_FAIL"
                Exit Select
            Case &H4F
                strMinorType = "EMPLOYEENO_AND_FACE_VERIFY_TIMEOUT"
                Exit Select
            Case &H50
                strMinorType = "FACE_RECOGNIZE_FAIL"
                Exit Select
            Case &H51
                strMinorType = "FIRSTCARD_AUTHORIZE_BEGIN"
                Exit Select
            Case &H52
                strMinorType = "FIRSTCARD_AUTHORIZE_END"
                Exit Select
            Case &H53
                strMinorType = "DOORLOCK_INPUT_SHORT_CIRCUIT"
                Exit Select
            Case &H54
                strMinorType = "DOORLOCK_INPUT_BROKEN_CIRCUIT"
                Exit Select
            Case &H55
                strMinorType = "DOORLOCK_INPUT_EXCEPTION"
                Exit Select
            Case &H56
                strMinorType = "DOORCONTACT_INPUT_SHORT_CIRCUIT"
                Exit Select
            Case &H57
                strMinorType = "DOORCONTACT_INPUT_BROKEN_CIRCUIT"
                Exit Select
            Case &H58
                strMinorType = "DOORCONTACT_INPUT_EXCEPTION"
                Exit Select
            Case &H59
                strMinorType = "OPENBUTTON_INPUT_SHORT_CIRCUIT"
                Exit Select
            Case &H5A
                strMinorType = "OPENBUTTON_INPUT_BROKEN_CIRCUIT"
                Exit Select
            Case &H5B
                strMinorType = "OPENBUTTON_INPUT_EXCEPTION"
                Exit Select
            Case &H5C
                strMinorType = "DOORLOCK_OPEN_EXCEPTION"
                Exit Select
            Case &H5D
                strMinorType = "DOORLOCK_OPEN_TIMEOUT"
                Exit Select
            Case &H5E
                strMinorType = "FIRSTCARD_OPEN_WITHOUT_AUTHORIZE"
                Exit Select
            Case &H5F
                strMinorType = "CALL_LADDER_RELAY_BREAK"
                Exit Select
            Case &H60
                strMinorType = "CALL_LADDER_RELAY_CLOSE"
                Exit Select
            Case &H61
                strMinorType = "AUTO_KEY_RELAY_BREAK"
                Exit Select
            Case &H62
                strMinorType = "AUTO_KEY_RELAY_CLOSE"
                Exit Select
            Case &H63
                strMinorType = "KEY_CONTROL_RELAY_BREAK"
                Exit Select
            Case &H64
                strMinorType = "KEY_CONTROL_RELAY_CLOSE"
                Exit Select
            Case &H65
                strMinorType = "EMPLOYEENO_AND_PW_PASS"
                Exit Select
            Case &H66
                strMinorType = "EMPLOYEENO_AND_PW_FAIL"
                Exit Select
            Case &H67
                strMinorType = "EMPLOYEENO_AND_PW_TIMEOUT"
                Exit Select
            Case &H68
                strMinorType = "HUMAN_DETECT_FAIL"
                Exit Select
            Case &H69
                strMinorType = "PEOPLE_AND_ID_CARD_COMPARE_PASS"
                Exit Select
            Case &H70
                strMinorType = "PEOPLE_AND_ID_CARD_COMPARE_FAIL"
                Exit Select
            Case &H71
                strMinorType = "CERTIFICATE_BLACK_LIST"
                Exit Select
            Case &H72
                strMinorType = "LEGAL_MESSAGE"
                Exit Select
            Case &H73
                strMinorType = "ILLEGAL_MESSAGE"
                Exit Select
            Case &H74
                strMinorType = "MAC_DETECT"
                Exit Select
            Case &H75
                strMinorType = "DOOR_OPEN_OR_DORMANT_FAIL"
                Exit Select
            Case &H76
                strMinorType = "AUTH_PLAN_DORMANT_FAIL"
                Exit Select
            Case &H77
                strMinorType = "CARD_ENCRYPT_VERIFY_FAIL"
                Exit Select
            Case &H78
                strMinorType = "SUBMARINEBACK_REPLY_FAIL"
                Exit Select
            Case &H82
                strMinorType = "DOOR_OPEN_OR_DORMANT_OPEN_FAIL"
                Exit Select
            Case &H84
                strMinorType = "DOOR_OPEN_OR_DORMANT_LINKAGE_OPEN_FAIL"
                Exit Select
            Case &H85
                strMinorType = "TRAILING"
                Exit Select
            Case &H83
                strMinorType = "HEART_BEAT"
                Exit Select
            Case &H86
                strMinorType = "REVERSE_ACCESS"
                Exit Select
            Case &H87
                strMinorType = "FORCE_ACCESS"
                Exit Select
            Case &H88
                strMinorType = "CLIMBING_OVER_GATE"
                Exit Select
            Case &H89
                strMinorType = "PASSING_TIMEOUT"
                Exit Select
            Case &H8A
                strMinorType = "INTRUSION_ALARM"
                Exit Select
            Case &H8B
                strMinorType = "FREE_GATE_PASS_NOT_AUTH"
                Exit Select
            Case &H8C
                strMinorType = "DROP_ARM_BLOCK"
                Exit Select
            Case &H8D
                strMinorType = "DROP_ARM_BLOCK_RESUME"
                Exit Select
            Case &H8E
                strMinorType = "LOCAL_FACE_MODELING_FAIL"
                Exit Select
            Case &H8F
                strMinorType = "STAY_EVENT"
                Exit Select
            Case &H97
                strMinorType = "PASSWORD_MISMATCH"
                Exit Select
            Case &H98
                strMinorType = "EMPLOYEE_NO_NOT_EXIST"
                Exit Select
            Case &H99
                strMinorType = "COMBINED_VERIFY_PASS"
                Exit Select
            Case &H9A
                strMinorType = "COMBINED_VERIFY_TIMEOUT"
                Exit Select
            Case &H9B
                strMinorType = "VERIFY_MODE_MISMATCH"
                Exit Select
            Case Else
                strMinorType = Convert.ToString(dwMinor, 16)
                Exit Select
        End Select

        Return strMinorType
    End Function

    ''' <summary>
    ''' Card type 1 to 8 maps to a name; 0, any other number, and text that cannot be parsed, which
    ''' TryParse turns into 0, give No effect.
    ''' </summary>
    Private Function CardTypeMap(byCardType As String) As String
        Dim strCardType As String = Nothing
        Dim cardtype As Integer = 0
        Int32.TryParse(byCardType, cardtype)
        Select Case cardtype
            Case 1
                strCardType = "Ordinary Card"
                Exit Select
            Case 2
                strCardType = "Disabled Card"
                Exit Select
            Case 3
                strCardType = "Black List Card"
                Exit Select
            Case 4
                strCardType = "Patrol Card"
                Exit Select
            Case 5
                strCardType = "Stress Card"
                Exit Select
            Case 6
                strCardType = "Super Card"
                Exit Select
            Case 7
                strCardType = "Guest Card"
                Exit Select
            Case 8
                strCardType = "Release Card"
                Exit Select
            Case Else
                strCardType = "No effect"
                Exit Select
        End Select

        Return strCardType
    End Function

    ''' <summary>
    ''' Report channel 1 to 3 maps to an upload target; anything else, unparsable text included,
    ''' gives No effect.
    ''' </summary>
    Private Function ProcessReportChannel(szReportChannel As String) As String
        Dim strReportChannel As String = Nothing
        Dim channel As Integer = 0
        Int32.TryParse(szReportChannel, channel)
        Select Case channel
            Case 1
                strReportChannel = "Upload"
                Exit Select
            Case 2
                strReportChannel = "Center 1 Upload"
                Exit Select
            Case 3
                strReportChannel = "Center 2 Upload"
                Exit Select
            Case Else
                strReportChannel = "No effect"
                Exit Select
        End Select

        Return strReportChannel
    End Function

    ''' <summary>
    ''' Reader kind 1 to 4 maps to a reader name; anything else gives No effect.
    ''' </summary>
    Private Function ProcessCardReader(szCardReaderKind As String) As String
        Dim strCardReader As String = Nothing

        Dim cardReader As Integer = 0
        Int32.TryParse(szCardReaderKind, cardReader)
        Select Case cardReader
            Case 1
                strCardReader = "IC Reader"
                Exit Select
            Case 2
                strCardReader = "Certificate Reader"
                Exit Select
            Case 3
                strCardReader = "Two-dimension Reader"
                Exit Select
            Case 4
                strCardReader = "Finger Print Head"
                Exit Select
            Case Else
                strCardReader = "No effect"
                Exit Select
        End Select

        Return strCardReader
    End Function

    ''' <summary>
    ''' Unlike the other maps here, 0 is a real case (Instant Zone), and because TryParse yields 0
    ''' for text it cannot parse, such text also comes back as Instant Zone; 12 and above give No
    ''' Effect.
    ''' </summary>
    Private Function ProcessByType(szType As String) As String
        Dim strType As String = Nothing

        Dim types As Integer = 0
        Int32.TryParse(szType, types)
        Select Case types
            Case 0
                strType = "Instant Zone"
                Exit Select
            Case 1
                strType = "24 Hour Zone"
                Exit Select
            Case 2
                strType = "Delay Zone"
                Exit Select
            Case 3
                strType = "Internal Zone"
                Exit Select
            Case 4
                strType = "Key Zone"
                Exit Select
            Case 5
                strType = "Fire Zone"
                Exit Select
            Case 6
                strType = "Perimeter Zone"
                Exit Select
            Case 7
                strType = "24 Hour Silent Zone"
                Exit Select
            Case 8
                strType = "24 Hour Auxiliary Zone"
                Exit Select
            Case 9
                strType = "24 Hour Vibration Zone"
                Exit Select
            Case 10
                strType = "Acs Emergency Open Zone"
                Exit Select
            Case 11
                strType = "Acs Emergency Close Zone"
                Exit Select
            Case Else
                strType = "No Effect"
                Exit Select
        End Select

        Return strType
    End Function

    ''' <summary>
    ''' Access value 1 to 3 names a network port; anything else gives No effect.
    ''' </summary>
    Private Function ProcessInternatAccess(szInternetAccess As String) As String
        Dim strInternetAccess As String = Nothing

        Dim access As Integer = 0
        Int32.TryParse(szInternetAccess, access)
        Select Case access
            Case 1
                strInternetAccess = "Up Network Port 1"
                Exit Select
            Case 2
                strInternetAccess = "Up Network Port 2"
                Exit Select
            Case 3
                strInternetAccess = "Down Network Port 1"
                Exit Select
            Case Else
                strInternetAccess = "No effect"
                Exit Select
        End Select

        Return strInternetAccess
    End Function

    ''' <summary>
    ''' Only 1 is named (QR Code); every other value, unparsable text included, gives No effect.
    ''' </summary>
    Private Function ProcessSwipeCard(szSwipeCardType As String) As String
        Dim strSwipeCardType As String = Nothing

        Dim cardType As Integer = 0
        Int32.TryParse(szSwipeCardType, cardType)
        If cardType = 1 Then
            strSwipeCardType = "QR Code"
        Else
            strSwipeCardType = "No effect"
        End If
        Return strSwipeCardType
    End Function
End Class
