Imports System.Net.Sockets
Imports Newtonsoft.Json

Public Class Client_Tcp
    Dim PathofImage As String = ""
    Private sMimeType1 As String = "text/plain"
    Private machineSN, DeviceID, Cmd_ID, CmdContent As String
    Dim sHttpVersion As String = ""
    ''' <summary>
    ''' Must hold the accepted connection before a request is processed, because the reply is
    ''' written to it and it is closed afterwards.
    ''' </summary>
    Public mySocket As Socket
    Dim ck_manchine As C_Machine
    Dim getUser As New C_getUser
    Dim getComamnd As New C_Command
    Dim takePic As C_TakePic
    Dim takeFace As C_TakeFace
    Dim takeSendXML As C_XML
    Dim sendFinger As C_sendFinger
    Dim Main As Mainserver
    ''' <summary>
    ''' C_Machine is built from the same Mainserver that every handler later logs through.
    ''' </summary>
    Sub New(ByVal xMain As Mainserver)
        Main = xMain
        ck_manchine = New C_Machine(xMain)
    End Sub
    Public Sub Analysis(ByVal bReceive As Byte())
        Dim sGETstr As String
        Try
            sGETstr = System.Text.Encoding.ASCII.GetString(bReceive)
            ' The substring value is never used, but it throws for input shorter than 70
            ' characters, so short requests are dropped silently by the Return below.
            Dim head As String = sGETstr.Substring(0, 70)
        Catch ex As Exception
            Return
        End Try
        ' The test is greater than 0, not greater than or equal, so a match at position 0 is
        ' ignored. A request line normally starts with the method, so the path comes later in the
        ' text.
        If sGETstr.IndexOf("getrequest") > 0 Then  'ถ้าพบอ้างอิง
            Main.WriteText_To_Listbox("Receive getrequest|" & sGETstr & "" & Now)
            Try
                getrequestProcess(bReceive)

            Catch ex As Exception
                ' DeviceID is a field set during parsing, so it may still hold the previous
                ' request's device if this request failed before reaching that point.
                Main.WriteError_To_Listbox(DeviceID & "-->Receive getrequest:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Counts seconds for the moment one day ago, treating every year as 12 months of 31 days from
    ''' year 2000. A month value one higher therefore adds 31 × 86400 = 2,678,400 seconds, and a
    ''' year one higher adds 372 days.
    ''' </summary>
    Public Function TimeStampReTime() As Double
        Dim d As Date = (Now.AddDays(-1))
        Dim Seconds As Double = 0.0
        Seconds = ((d.Year - 2000) * 12 * 31 + (d.Month - 1) * 31 + (d.Day - 1))
        Seconds *= 86400

        Seconds += (d.Hour * 60 * 60)
        Seconds += (d.Minute * 60)
        Seconds += d.Second
        Return Seconds
    End Function
    Public Sub ProcessLineNotify(bReceive As Byte())
        '   /getrequest/<db>/Line/clr_Line/<TYPE>/<arg>/
        Dim sGETstr As String = System.Text.Encoding.UTF8.GetString(bReceive)
        Try
            ' For "GET /getrequest/db1/Line/clr_Line/USER/7/", splitting on the slash gives
            ' s(2)="db1", s(4)="clr_Line", s(5)="USER" and s(6)="7". A shorter path throws here
            ' and the empty Catch swallows it.
            Dim s() As String = sGETstr.Split("/")
            If s(4) = "clr_Line" Then
                Dim manage As New C_LineAPINotifyPlus()
                ' A TYPE that matches none of these cases does nothing. ConfigDatabase ignores the
                ' database segment.
                Select Case s(5)
                    Case "ALL"
                        manage.MEM_deleteDatabase(Trim(s(2) & ""))
                    Case "USER"
                        manage.MEM_deleteUser(Trim(s(2) & ""), Trim(s(6) & ""))
                    Case "DEP"
                        manage.MEM_deleteDepartmentName(Trim(s(2) & ""), Trim(s(6) & ""))
                    Case "MACHINE"
                        manage.MEM_deleteMachine(Trim(s(2) & ""), Trim(s(6) & ""))
                    Case "ConfigDatabase"
                        Main.getIPfromDB()
                    Case "loadmachine"
                        Dim ehome As New C_MachineEHome(Main)

                        ehome.loadMachine(Trim(s(6) & ""))
                End Select
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub getrequestProcess(bReceive As Byte())
        Dim sGETstr As String = System.Text.Encoding.UTF8.GetString(bReceive)
        Dim sReply As String = ""
        Dim iTotBytes As Integer = 0


        ' The HTTP version is read as the 8 characters at the first "HTTP" after index 0, e.g.
        ' "HTTP/1.1". If "HTTP" is missing, the throw escapes to Analysis, which logs it.
        If sGETstr.IndexOf("/Line/clr_Line/") > 0 Then
            sHttpVersion = sGETstr.Substring(sGETstr.IndexOf("HTTP", 1), 8)
            Call ProcessLineNotify(bReceive)

            Main.WriteError_To_Listbox("Update Config from web")
        Else
            sHttpVersion = ""
            Dim sCommand As String = ""
            Try
                sHttpVersion = sGETstr.Substring(sGETstr.IndexOf("HTTP", 1), 8)
                DeviceID = Nothing
                ' Url stops just before "HTTP", so its last segment keeps the trailing space.
                ' urlParts(2) is the device, (3) the command and (4) the optional command id.
                Dim Url As String = sGETstr.Substring(0, sGETstr.IndexOf("HTTP", 1))
                Dim urlParts() As String = Url.Split("/")
                DeviceID = urlParts(2)
                ' A path with no fifth segment leaves Cmd_ID empty instead of failing the whole
                ' request.
                Try
                    Cmd_ID = "" & urlParts(4)
                Catch ex As Exception
                    Cmd_ID = ""
                End Try

                Dim machineFound As Boolean = False
                Try
                    Dim ck_maChineEhome = Main.Ehome.ck_manchineEhome.ckEhome(DeviceID)
                    If ck_maChineEhome IsNot Nothing Then
                        ' A device counts as found only when the lookup returns an entry whose
                        ' m_iUserID is zero or more. Otherwise the not-found message below is
                        ' logged.
                        If ck_maChineEhome.m_iUserID >= 0 Then
                            machineFound = True

                            Try
                                ' Trim removes the space left before "HTTP" when the command is
                                ' the last path segment.
                                sCommand = Trim(urlParts(3) & "")
                            Catch ex As Exception

                            End Try

                            Main.Ehome.FilePath_Facehttp = FilePath_Facehttp

                            Select Case sCommand
                                Case "allsenduser"
                                    Dim dt As DataTable = Main.Ehome.GetPerson.getDataUserAll(ck_maChineEhome.MachID)
                                    If Not dt Is Nothing Then
                                        If dt.Rows.Count > 0 Then
                                            Main.Ehome.cThreading.sendPersonToMachine(ck_maChineEhome, dt, "")
                                        End If
                                    End If
                                Case "senduser"
                                    getComamnd.getCommandByUser(ck_maChineEhome.MachID, "senduser=")
                                    ' Only the first matching command row is used. From CmdContent
                                    ' "senduser=1001", the text after the first "=" gives UserID
                                    ' "1001". Content without "=" throws inside the Try, and
                                    ' UserID stays empty.
                                    If getComamnd.ds_.Tables("ZFP_CommanManchine").Rows.Count > 0 Then
                                        Dim UserID As String = ""
                                        Try
                                            UserID = (getComamnd.ds_.Tables("ZFP_CommanManchine").Rows(0)("CmdContent") & "").Split("=")(1)
                                        Catch ex As Exception

                                        End Try

                                        Main.Ehome.cThreading.sendPersonToMachine2(ck_maChineEhome, UserID, Cmd_ID)
                                    End If
                                Case "deluser"
                                    getComamnd.getCommandByUser(ck_maChineEhome.MachID, "deluser=")
                                    If getComamnd.ds_.Tables("ZFP_CommanManchine").Rows.Count > 0 Then
                                        Dim UserID As String = ""
                                        Try
                                            UserID = (getComamnd.ds_.Tables("ZFP_CommanManchine").Rows(0)("CmdContent") & "").Split("=")(1)
                                        Catch ex As Exception

                                        End Try
                                        Main.Ehome.cThreading.DelPersonToMachine2(ck_maChineEhome, UserID, "")
                                    End If
                                Case "alldeluser"
                                    Main.Ehome.cThreading.DelPersonAll(ck_maChineEhome, "")
                                Case "getallface"
                                    Main.Ehome.cThreading.getFaceOnly(ck_maChineEhome, "")
                                Case "getuserall"
                                    getComamnd.getCommand(ck_maChineEhome.MachID, "getuserall")
                                    ' Unlike alldeluser and getallface, this fetch runs only if a
                                    ' pending getuserall command row exists for the machine.
                                    If getComamnd.ds_.Tables("ZFP_CommanManchine").Rows.Count > 0 Then
                                        Main.Ehome.cThreading.getUserandFaceAllfromMachin(ck_maChineEhome, "")

                                    End If
                                Case "relog"
                                    Dim begin As String = ""
                                    Dim finish As String = ""

                                    ' The same begin and finish variables, starting empty, are
                                    ' handed to getDataRelog and then to getEventLog along with
                                    ' Cmd_ID.
                                    Main.Ehome.Relog_.getDataRelog(ck_maChineEhome.MachID, "relog", begin, finish)
                                    Main.Ehome.cThreading.getEventLog(ck_maChineEhome, begin, finish, Cmd_ID)

                                Case "getuser"
                                    getComamnd.getCommandByUser(ck_maChineEhome.MachID, "getuser=")
                                    If getComamnd.ds_.Tables("ZFP_CommanManchine").Rows.Count > 0 Then
                                        Dim UserID As String = ""


                                        Try
                                            UserID = (getComamnd.ds_.Tables("ZFP_CommanManchine").Rows(0)("CmdContent") & "").Split("=")(1)
                                        Catch ex As Exception

                                        End Try
                                        Main.Ehome.cThreading.getUserandFaceByUser(ck_maChineEhome, UserID, Cmd_ID, "")

                                    End If
                                Case "info"
                                    Main.Ehome.cThreading.Info(ck_maChineEhome, "") 'ดึง sn,DeviceID
                                Case "clrDataAll"
                                    Main.Ehome.cThreading.ClearDataAll(ck_maChineEhome, "")    'ลบข้อมูลทั้งหมด
                                Case "reboot"
                                    ' The reboot call is marshalled onto the Mainserver's UI
                                    ' thread with Invoke, and its result is not acted on.
                                    Main.Invoke(New MethodInvoker(Sub()
                                                                      If Main.Ehome.CkConnec.Reboot(ck_maChineEhome, Main) = True Then
                                                                      End If
                                                                  End Sub))
                            End Select

                        End If
                    End If

                    If machineFound = False Then

                        Main.WriteError_To_Listbox("!!! ไม่พบ EhomeName : " & DeviceID & " ในระบบ    " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    End If

                Catch ex As Exception
                End Try
            Catch ex As Exception
                ' Errors while parsing the URL end the method here, so no reply is sent and
                ' mySocket is not closed. Errors in the device dispatch are swallowed by the inner
                ' Catch, and the OK reply still goes out.
                Main.WriteError_To_Listbox(DeviceID & "-->getrequestProcess: Error :" & ex.Message & "|" & ex.StackTrace & " " & Format(Now, "dd-MMM-yyy HH:mm"))
                Return
            End Try
        End If
        sReply = "OK"
        ' iTotBytes is the UTF-8 byte count of the body, so Content-Length matches what
        ' SendToBrowser writes next.
        Dim bSendData As Byte() = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(sReply)
        iTotBytes = bSendData.Length
        SendHeader(sHttpVersion, sMimeType1, iTotBytes, " 200 OK")
        SendToBrowser(bSendData)
        ' Closing after the body means one request per connection. Header and body must both be
        ' sent before this line.
        mySocket.Close()
        sReply = ""
        Application.DoEvents()

    End Sub
    Public Sub SendHeader(ByVal sHttpVersion As String, ByVal sMIMEHeader As String, ByVal iTotBytes As Integer, ByVal sStatusCode As String)
        Dim sBuffer As String = Nothing
        If sMIMEHeader.Length = 0 Then
            sMIMEHeader = "text/html"
        End If
        ' sStatusCode carries its own leading space, e.g. "HTTP/1.1" & " 200 OK".
        sBuffer = sBuffer & sHttpVersion & sStatusCode & vbCrLf
        sBuffer = sBuffer & "Server: cx1193719-b" & vbCrLf
        sBuffer = sBuffer & "Content-Type: " & sMIMEHeader & vbCrLf
        sBuffer = sBuffer & "Accept-Ranges: bytes" & vbCrLf

        ' Builds an HTTP-style date in UTC, e.g. "Mon, 5 Jan …". The day is not zero-padded.
        ' UtcNow is read separately for each part, so the parts could straddle a second boundary.
        Dim dayName As String = DateTime.UtcNow.DayOfWeek.ToString.Remove(3)
        Dim month As String = ""
        Select Case DateTime.UtcNow.Month
            Case 1
                month = "Jan"
            Case 2
                month = "Feb"
            Case 3
                month = "Mar"
            Case 4
                month = "Apr"
            Case 5
                month = "May"
            Case 6
                month = "Jun"
            Case 7
                month = "Jul"
            Case 8
                month = "Aug"
            Case 9
                month = "Sep"
            Case 10
                month = "Oct"
            Case 11
                month = "Nov"
            Case 12
                month = "Dec"
        End Select
        Dim hr As String = DateTime.UtcNow.Hour.ToString("00")
        Dim min As String = DateTime.UtcNow.Minute.ToString("00")
        Dim sec As String = DateTime.UtcNow.Second.ToString("00")

        sBuffer = sBuffer & "Date: " & dayName & ", " & DateTime.UtcNow.Day & " " & month & " " & DateTime.UtcNow.Year & " " & hr & ":" & min & ":" & sec & " GMT" & vbCrLf

        ' The empty line from the two CRLFs ends the header block, so the body must be sent
        ' immediately after.
        sBuffer = sBuffer & "Content-Length: " & iTotBytes & vbCrLf & vbCrLf

        ' The header text is plain ASCII, which gb2312 encodes byte for byte.
        Dim bSendData As [Byte]() = System.Text.Encoding.GetEncoding("gb2312").GetBytes(sBuffer)

        SendToBrowser(bSendData)

    End Sub


    Public Sub SendToBrowser(ByVal bSendData As [Byte]())
        Dim iNumBytes As Int32 = 0
        Try
            ' Sends only while the socket reports itself connected. Send's result and any
            ' exception are ignored, so a failed write is never reported to the caller.
            If mySocket.Connected Then
                If mySocket.Send(bSendData, bSendData.Length, SocketFlags.None) = -1 Then
                Else
                End If
            Else
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
