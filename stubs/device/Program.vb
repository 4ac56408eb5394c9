' stands in for an access-control terminal: start-up, the CMS link, picture upload, alarms and the console

Public Module Program
    Public Id As String = "DEV01"
    Public Serial As String = "DS-K1T000001"
    Public Cms As String = "127.0.0.1:7660"
    Public Alarm As String = "127.0.0.1:7332"
    Public Storage As String = "127.0.0.1:10003"
    Public HttpAddr As String = "127.0.0.1:8091"
    Public HttpUser As String = "admin"
    Public HttpPassword As String = "12345"
    Public Online As Boolean
    Public RebootPending As Boolean

    Sub Main(args As String())
        For i = 0 To args.Length - 2 Step 2
            Dim v = args(i + 1)
            Select Case args(i).ToLowerInvariant
                Case "--id" : Id = v
                Case "--serial" : Serial = v
                Case "--cms" : Cms = v
                Case "--alarm" : Alarm = v
                Case "--storage" : Storage = v
                Case "--http" : HttpAddr = v
                Case "--user" : HttpUser = v
                Case "--password" : HttpPassword = v
                Case Else : Console.WriteLine("unknown option " & args(i)) : Return
            End Select
        Next
        If St.TimeZone = "" Then St.TimeZone = "CST" & If(St.TzOffset < TimeSpan.Zero, "+", "-") & St.TzOffset.Duration.ToString("h\:mm\:ss")
        Console.WriteLine("terminal {0} serial {1}: cms {2}, alarm {3}, storage {4}, http {5}", Id, Serial, Cms, Alarm, Storage, HttpAddr)
        Web.Start()
        Dim t As New Thread(AddressOf CmsLoop) With {.IsBackground = True}
        t.Start()
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then Thread.Sleep(Timeout.Infinite)
            If line.Trim = "quit" Then Exit Do
            Try
                Command(line.Trim)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        Loop
    End Sub

    Function Host(addr As String) As String
        Return addr.Substring(0, addr.LastIndexOf(":"c))
    End Function

    Function Port(addr As String) As Integer
        Return CInt(addr.Substring(addr.LastIndexOf(":"c) + 1))
    End Function

    ' ---- byte helpers for the line-headed protocols ----
    Function ReadLine(s As Stream) As String
        Dim buf As New MemoryStream
        Do
            Dim b = s.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then Exit Do
            buf.WriteByte(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(buf.ToArray).TrimEnd(ChrW(13))
    End Function

    Function ReadExact(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = s.Read(b, got, n - got)
            If r <= 0 Then Throw New EndOfStreamException()
            got += r
        End While
        Return b
    End Function

    Sub Send(s As Stream, header As String, Optional body As Byte() = Nothing)
        Dim h = Encoding.UTF8.GetBytes(header & vbLf)
        s.Write(h, 0, h.Length)
        If body IsNot Nothing Then s.Write(body, 0, body.Length)
        s.Flush()
    End Sub

    ' ---- CMS: register, then answer the server's requests one at a time ----
    Sub CmsLoop()
        Dim lastErr = ""
        Do
            Try
                Using c As New TcpClient()
                    c.Connect(Host(Cms), Port(Cms))
                    Dim s = c.GetStream()
                    Send(s, "REGISTER " & Id & " " & Serial)
                    Dim ans = ReadLine(s)
                    If ans Is Nothing OrElse Not ans.StartsWith("OK") Then
                        Console.WriteLine("cms: registration refused (" & ans & ")")
                    Else
                        Online = True
                        lastErr = ""
                        Console.WriteLine("cms: registered, " & ans)
                        Do
                            Dim h = ReadLine(s)
                            If h Is Nothing Then Exit Do
                            Dim p = h.Split(" "c)
                            If p.Length < 5 OrElse p(0) <> "REQ" Then Console.WriteLine("cms: bad header " & h) : Exit Do
                            Dim url = String.Join(" ", p, 3, p.Length - 4)
                            Dim body = ReadExact(s, CInt(p(p.Length - 1)))
                            Dim r = Isapi.Handle(p(2), url, body)
                            Dim rb = Encoding.UTF8.GetBytes(r.Body)
                            Console.WriteLine("cms: {0} {1} -> {2} ({3} bytes)", p(2), url, r.Status, rb.Length)
                            Send(s, "RSP " & p(1) & " " & r.Status & " " & rb.Length, rb)
                            If RebootPending Then Exit Do
                        Loop
                    End If
                End Using
            Catch ex As Exception
                If ex.Message <> lastErr Then Console.WriteLine("cms: " & ex.Message)
                lastErr = ex.Message
            End Try
            If Online Then Console.WriteLine("cms: disconnected")
            Online = False
            ' A reboot in this stub only closes the CMS link and waits the same five seconds
            ' before registering again. Users, cards, faces and events stay in memory, unlike a
            ' real terminal, which restarts.
            If RebootPending Then
                Console.WriteLine("rebooting...")
                RebootPending = False
            End If
            Thread.Sleep(5000)
        Loop
    End Sub

    ''' <summary>Uploads a picture to the storage server; True when it answered OK.</summary>
    Function Store(name As String, data As Byte()) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect(Host(Storage), Port(Storage))
                Dim s = c.GetStream()
                Send(s, "STORE " & name & " " & data.Length, data)
                Dim ans = ReadLine(s)
                Console.WriteLine("storage: {0} ({1} bytes) -> {2}", name, data.Length, ans)
                Return ans = "OK"
            End Using
        Catch ex As Exception
            Console.WriteLine("storage: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>A storage name with no colon, no path separator and no picture extension, so the server keeps it as is.</summary>
    Function PicName(kind As String, key As String) As String
        Static n As Integer
        n += 1
        Dim safe = New String(key.Select(Function(ch) If(Char.IsLetterOrDigit(ch), ch, "_"c)).ToArray)
        Return Id & "_" & kind & "_" & safe & "_" & DevNow().ToString("yyyyMMddHHmmss") & "_" & n
    End Function

    Sub SendAlarm(e As AcsEv, picUrl As String)
        Dim x As New XElement("EventNotificationAlert",
            New XElement("DeviceID", Id),
            New XElement("Time", e.Time.ToString("yyyy-MM-ddTHH:mm:ss")),
            New XElement("MajorType", e.Major),
            New XElement("MinorType", e.Minor),
            New XElement("AccessControllerEvent",
                New XElement("serialNo", e.Serial),
                New XElement("employeeNoString", e.EmployeeNo),
                New XElement("name", e.Name),
                New XElement("cardNo", e.CardNo),
                New XElement("currentVerifyMode", e.VerifyMode),
                If(e.Label = "", Nothing, New XElement("label", e.Label)),
                If(e.Temperature = "", Nothing, New XElement("currTemperature", e.Temperature)),
                If(e.Mask = "", Nothing, New XElement("mask", e.Mask))),
            If(picUrl = "", Nothing, New XElement("PicDataUrl", picUrl)))
        Dim b = Encoding.UTF8.GetBytes(x.ToString(SaveOptions.DisableFormatting))
        Using u As New UdpClient()
            u.Send(b, b.Length, Host(Alarm), Port(Alarm))
        End Using
        Console.WriteLine("alarm: event #{0} sent ({1} bytes)", e.Serial, b.Length)
    End Sub

    ' ---- console ----
    Sub Command(line As String)
        Dim p = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If p.Length = 0 Then Return
        Select Case p(0).ToLowerInvariant
            Case "enrol", "enroll"
                If p.Length < 5 Then Console.WriteLine("usage: enrol <employeeNo> <name> <card|-> <facePicture.jpg|->") : Return
                Enrol(p(1), p(2), p(3), p(4))
            Case "swipe"
                If p.Length < 2 Then Console.WriteLine("usage: swipe <employeeNo> [t=<temperature>] [mask=yes|no] [label words]") : Return
                Swipe(p)
            Case "list"
                St.Dump()
            Case Else
                Console.WriteLine("commands: enrol <employeeNo> <name> <card|-> <face.jpg|->, swipe <employeeNo> [t=36.5] [mask=yes] [label], list, quit")
        End Select
    End Sub

    Sub Enrol(emp As String, name As String, card As String, picFile As String)
        Dim pic As Byte() = If(picFile = "-", Nothing, File.ReadAllBytes(picFile))
        SyncLock St.Lk
            Dim u = St.FindUser(emp)
            If u Is Nothing Then
                Dim d = DevNow().Date
                u = New User With {.EmployeeNo = emp, .BeginTime = d.ToString("yyyy-MM-ddTHH:mm:ss"), .EndTime = d.AddYears(10).AddSeconds(-1).ToString("yyyy-MM-ddTHH:mm:ss")}
                St.Users.Add(u)
            End If
            u.Name = name
            If card <> "-" Then
                St.Cards.RemoveAll(Function(c) c.CardNo = card)
                St.Cards.Add(New Card With {.EmployeeNo = emp, .CardNo = card})
            End If
            If pic IsNot Nothing Then
                If St.FindLib("1") Is Nothing Then St.Libs.Add(New FaceLib With {.FDID = "1", .LibType = "blackFD", .Name = "Default"})
                St.Faces.RemoveAll(Function(f) f.FPID = emp)
                St.Faces.Add(New Face With {.FDID = "1", .FPID = emp, .Pic = pic})
            End If
        End SyncLock
        Console.WriteLine("enrolled {0} '{1}' card {2} face {3}", emp, name, card, If(pic Is Nothing, "-", pic.Length & " bytes"))
    End Sub

    Sub Swipe(p As String())
        Dim e As AcsEv
        SyncLock St.Lk
            Dim u = St.FindUser(p(1))
            If u Is Nothing Then Console.WriteLine("no user " & p(1)) : Return
            Dim f = St.Faces.FirstOrDefault(Function(x) x.FPID = u.EmployeeNo)
            Dim c = St.Cards.FirstOrDefault(Function(x) x.EmployeeNo = u.EmployeeNo)
            If f Is Nothing AndAlso c Is Nothing Then Console.WriteLine("user " & p(1) & " has no face or card to verify") : Return
            e = New AcsEv With {.Serial = St.NextSerial, .Major = 5, .Time = DevNow(), .EmployeeNo = u.EmployeeNo, .Name = u.Name}
            St.NextSerial += 1
            If f IsNot Nothing Then
                e.Minor = &H4B : e.VerifyMode = "face" : e.Pic = f.Pic
            Else
                e.Minor = &H1 : e.VerifyMode = "card" : e.CardNo = c.CardNo
            End If
            Dim words As New List(Of String)
            For Each a In p.Skip(2)
                If a.StartsWith("t=") Then
                    e.Temperature = a.Substring(2)
                ElseIf a.StartsWith("mask=") Then
                    e.Mask = a.Substring(5)
                Else
                    words.Add(a)
                End If
            Next
            e.Label = String.Join(" ", words)
            St.Events.Add(e)
        End SyncLock
        Console.WriteLine("event #{0} {1:yyyy-MM-ddTHH:mm:ss} {2} pass for {3}", e.Serial, e.Time, e.VerifyMode, e.EmployeeNo)
        If Not Online Then Console.WriteLine("offline: event kept, no alarm sent") : Return
        Dim url = ""
        If e.Pic IsNot Nothing Then
            Dim n = PicName("ev", e.Serial.ToString)
            If Store(n, e.Pic) Then url = "/pic?" & n
        End If
        SendAlarm(e, url)
    End Sub
End Module
