' stands in for an access-control terminal: its ISAPI requests, answered from the in-memory state

Public Class Reply
    Public Status As Integer
    Public Body As String
    Sub New(status As Integer, body As String)
        Me.Status = status : Me.Body = body
    End Sub
End Class

''' <summary>An ISAPI failure: HTTP status, ISAPI statusCode and subStatusCode.</summary>
Public Class IsapiError
    Inherits Exception
    Public Status As Integer
    Public Code As Integer
    Public Sub New(status As Integer, code As Integer, subStatus As String)
        MyBase.New(subStatus)
        Me.Status = status : Me.Code = code
    End Sub
End Class

Public Module Isapi
    Const XmlNs As String = "http://www.isapi.org/ver20/XMLSchema"

    Function Handle(method As String, url As String, body As Byte()) As Reply
        Dim q = url.IndexOf("?"c)
        Dim path = If(q >= 0, url.Substring(0, q), url).TrimEnd("/"c).ToLowerInvariant
        Dim query = If(q >= 0, url.Substring(q + 1), "")
        Dim m = method.ToUpperInvariant
        Dim text = If(m = "GET" OrElse m = "DELETE", "", Encoding.UTF8.GetString(body))
        Dim asJson = query.ToLowerInvariant.Contains("format=json")
        Try
            SyncLock St.Lk
                Return Route(m, path, url, text)
            End SyncLock
        Catch ex As IsapiError
            Return Failure(ex.Status, ex.Code, ex.Message, url, asJson)
        Catch ex As JsonException
            Return Failure(400, 6, "badJsonContent", url, asJson)
        Catch ex As System.Xml.XmlException
            Return Failure(400, 5, "badXmlFormat", url, asJson)
        Catch ex As Exception
            Return Failure(400, 6, "badParameters", url, asJson)
        End Try
    End Function

    Function Route(m As String, path As String, url As String, text As String) As Reply
        Dim seg = path.Split("/"c)
        Dim last = seg(seg.Length - 1)
        Select Case m & " " & path
            Case "POST /isapi/accesscontrol/userinfo/search" : Return UserSearch(J(text, "UserInfoSearchCond"))
            Case "GET /isapi/accesscontrol/userinfo/count" : Return Count("UserInfoCount", "userNumber", St.Users.Count)
            Case "PUT /isapi/accesscontrol/userinfo/setup" : Return UserSetUp(J(text, "UserInfo"), url)
            Case "PUT /isapi/accesscontrol/userinfo/delete"
                For Each e In J(text, "UserInfoDelCond")("EmployeeNoList")
                    St.RemoveUser(CStr(e("employeeNo")))
                Next
                Return Ok(url)
            Case "PUT /isapi/accesscontrol/userinfodetail/delete"
                Dim d = J(text, "UserInfoDetail")
                If CStr(d("mode")) = "all" Then
                    St.Users.Clear() : St.Cards.Clear() : St.Faces.Clear()
                Else
                    For Each e In d("EmployeeNoList")
                        St.RemoveUser(CStr(e("employeeNo")))
                    Next
                End If
                Return Ok(url)
            Case "POST /isapi/accesscontrol/cardinfo/search" : Return CardSearch(J(text, "CardInfoSearchCond"))
            Case "GET /isapi/accesscontrol/cardinfo/count" : Return Count("CardInfoCount", "cardNumber", St.Cards.Count)
            Case "PUT /isapi/accesscontrol/cardinfo/setup" : Return CardSetUp(J(text, "CardInfo"), url)
            Case "POST /isapi/accesscontrol/acsevent" : Return EventSearch(J(text, "AcsEventCond"))
            Case "POST /isapi/accesscontrol/acseventtotalnum" : Return EventTotal(J(text, "AcsEventTotalNumCond"))
            Case "PUT /isapi/accesscontrol/acsevent/storagecfg" : Return StorageCfg(J(text, "EventStorageCfg"), url)
            Case "PUT /isapi/accesscontrol/clearpicturecfg"
                Dim f = J(text, "ClearPictureCfg")("ClearFlags")
                If f("facePicture") IsNot Nothing AndAlso CBool(f("facePicture")) Then St.Faces.Clear()
                If f("capOrVerifyPicture") IsNot Nothing AndAlso CBool(f("capOrVerifyPicture")) Then
                    For Each e In St.Events : e.Pic = Nothing : Next
                End If
                Return Ok(url)
            Case "GET /isapi/intelligent/fdlib/count" : Return FaceCount(url)
            Case "POST /isapi/intelligent/fdlib/fdsearch" : Return FaceSearch(Parse(text), url)
            Case "POST /isapi/intelligent/fdlib" : Return FaceLibCreate(Parse(text), url)
            Case "DELETE /isapi/intelligent/fdlib"
                St.Libs.Clear() : St.Faces.Clear()
                Return Ok(url)
            Case "GET /isapi/system/deviceinfo" : Return DeviceInfo()
            Case "GET /isapi/system/network/interfaces" : Return New Reply(200, Xml(NetInterface()))
            Case "GET /isapi/system/network/interfaces/1/ipaddress" : Return New Reply(200, Xml(IpAddress()))
            Case "PUT /isapi/system/time" : Return SetTime(text, url)
            Case "PUT /isapi/system/reboot"
                ' A reboot is only counted and flagged in this stub, unlike a real terminal, which
                ' restarts. The CMS loop checks the flag only after it has sent this reply.
                St.Reboots += 1
                Program.RebootPending = True
                Return New Reply(200, Xml(Status(url, 1, "OK", "ok")))
            Case "GET /isapi/accesscontrol/deployinfo"
                Dim c = Program.Cms
                Dim dep As New JObject From {{"deployNo", 1}, {"deployType", 0}, {"ipAddr", Program.Host(c)}, {"port", Program.Port(c)}, {"online", Program.Online}}
                Return New Reply(200, Ser(New JObject From {{"DeployInfo", New JObject From {{"DeployList", New JArray(dep)}}}}))
        End Select
        If m = "PUT" AndAlso seg.Length = 5 AndAlso IsNumeric(last) Then
            Select Case seg(3)
                Case "userrightweekplancfg", "userrightplantemplate", "userrightholidayplancfg", "userrightholidaygroupcfg"
                    Dim jo = Parse(text)
                    Dim key = jo.Properties.First.Name
                    If key.ToLowerInvariant <> seg(3) OrElse jo(key).Type <> JTokenType.Object Then Throw New IsapiError(400, 6, "badJsonContent")
                    St.Plans(key & "/" & CInt(last)) = Ser(jo(key))
                    Return Ok(url)
            End Select
        End If
        Throw New IsapiError(404, 4, "notSupport")
    End Function

    ' ---- reply helpers ----
    ''' <summary>Parses a request body, keeping date-like strings as text.</summary>
    Function Parse(text As String) As JObject
        Dim o = JsonConvert.DeserializeObject(Of JObject)(text, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
        If o Is Nothing Then Throw New IsapiError(400, 6, "badJsonContent")
        Return o
    End Function

    Function J(text As String, root As String) As JToken
        Dim t = Parse(text)(root)
        If t Is Nothing OrElse t.Type <> JTokenType.Object Then Throw New IsapiError(400, 6, "badJsonContent")
        Return t
    End Function

    Function Ser(t As JToken) As String
        Return t.ToString(Formatting.None)
    End Function

    Function Ok(url As String) As Reply
        Return New Reply(200, Ser(New JObject From {{"requestURL", url}, {"statusCode", 1}, {"statusString", "OK"}, {"subStatusCode", "ok"}}))
    End Function

    Function Failure(http As Integer, code As Integer, subStatus As String, url As String, asJson As Boolean) As Reply
        Dim s = {"", "OK", "Device Busy", "Device Error", "Invalid Operation", "Invalid XML Format", "Invalid XML Content"}(code)
        If Not asJson Then Return New Reply(http, Xml(Status(url, code, s, subStatus)))
        Return New Reply(http, Ser(New JObject From {{"requestURL", url}, {"statusCode", code}, {"statusString", s},
                                                      {"subStatusCode", subStatus}, {"errorCode", code * &H1000000}, {"errorMsg", subStatus}}))
    End Function

    Function Status(url As String, code As Integer, s As String, subStatus As String) As XElement
        Return El("ResponseStatus", El("requestURL", url), El("statusCode", code), El("statusString", s), El("subStatusCode", subStatus))
    End Function

    Function El(name As String, ParamArray content As Object()) As XElement
        Return New XElement(XName.Get(name, XmlNs), content)
    End Function

    Function Xml(e As XElement) As String
        e.SetAttributeValue("version", "2.0")
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & e.ToString()
    End Function

    ''' <summary>Counts are pretty-printed with the number alone on its line, as the server reads digits up to the line feed.</summary>
    Function Count(root As String, key As String, n As Integer) As Reply
        Return New Reply(200, "{" & vbLf & "  """ & root & """: {" & vbLf & "    """ & key & """: " & n & vbLf & "  }" & vbLf & "}" & vbLf)
    End Function

    ''' <summary>Cuts one page out of a result list; status is OK, MORE or NO MATCH.</summary>
    Function Page(Of T)(all As List(Of T), cond As JToken, ByRef status As String) As List(Of T)
        Dim pos = CInt(cond("searchResultPosition")), max = CInt(cond("maxResults"))
        If pos < 0 OrElse max <= 0 Then Throw New IsapiError(400, 6, "badParameters")
        Dim items = all.Skip(pos).Take(max).ToList
        status = If(items.Count = 0, "NO MATCH", If(pos + items.Count < all.Count, "MORE", "OK"))
        Return items
    End Function

    Function Wanted(cond As JToken, listName As String, key As String) As List(Of String)
        If cond(listName) Is Nothing Then Return Nothing
        Return cond(listName).Select(Function(e) CStr(e(key))).ToList
    End Function

    Function SearchResult(root As String, cond As JToken, status As String, n As Integer, total As Integer, listName As String, items As JArray) As Reply
        Dim r As New JObject From {{"searchID", CStr(cond("searchID"))}, {"responseStatusStrg", status}, {"numOfMatches", n}, {"totalMatches", total}}
        If n > 0 Then r(listName) = items
        Return New Reply(200, Ser(New JObject From {{root, r}}))
    End Function

    ' ---- users and cards ----
    Function UserSearch(c As JToken) As Reply
        Dim want = Wanted(c, "EmployeeNoList", "employeeNo")
        Dim all = St.Users.Where(Function(u) want Is Nothing OrElse want.Contains(u.EmployeeNo)).ToList
        Dim status = ""
        Dim items = Page(all, c, status)
        Dim arr As New JArray
        For Each u In items
            arr.Add(New JObject From {
                {"employeeNo", u.EmployeeNo}, {"name", u.Name}, {"userType", u.UserType}, {"closeDelayEnabled", False},
                {"Valid", New JObject From {{"enable", u.ValidEnable}, {"beginTime", u.BeginTime}, {"endTime", u.EndTime}, {"timeType", "local"}}},
                {"belongGroup", ""}, {"password", u.Password}, {"doorRight", u.DoorRight},
                {"RightPlan", New JArray(New JObject From {{"doorNo", 1}, {"planTemplateNo", u.PlanTemplateNo}})},
                {"maxOpenDoorTime", 0}, {"openDoorTime", 0}, {"localUIRight", u.LocalUIRight}, {"userVerifyMode", u.VerifyMode},
                {"numOfCard", St.Cards.Where(Function(x) x.EmployeeNo = u.EmployeeNo).Count},
                {"numOfFace", St.Faces.Where(Function(x) x.FPID = u.EmployeeNo).Count}})
        Next
        Return SearchResult("UserInfoSearch", c, status, items.Count, all.Count, "UserInfo", arr)
    End Function

    Function UserSetUp(j As JToken, url As String) As Reply
        Dim emp = CStr(j("employeeNo"))
        If String.IsNullOrEmpty(emp) Then Throw New IsapiError(400, 6, "badParameters")
        Dim v = j("Valid")
        Dim b = If(v IsNot Nothing AndAlso v("beginTime") IsNot Nothing, CStr(v("beginTime")), Nothing)
        Dim e = If(v IsNot Nothing AndAlso v("endTime") IsNot Nothing, CStr(v("endTime")), Nothing)
        Dim d As DateTime
        For Each t In {b, e}
            If t IsNot Nothing AndAlso Not DateTime.TryParse(t, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Throw New IsapiError(400, 6, "badParameters")
        Next
        Dim u = St.FindUser(emp)
        If u Is Nothing Then
            u = New User With {.EmployeeNo = emp, .BeginTime = "2000-01-01T00:00:00", .EndTime = "2037-12-31T23:59:59"}
            St.Users.Add(u)
        End If
        If j("name") IsNot Nothing Then u.Name = CStr(j("name"))
        If j("userType") IsNot Nothing Then u.UserType = CStr(j("userType"))
        If j("password") IsNot Nothing Then u.Password = CStr(j("password"))
        If j("localUIRight") IsNot Nothing Then u.LocalUIRight = CBool(j("localUIRight"))
        If j("doorRight") IsNot Nothing Then u.DoorRight = CStr(j("doorRight"))
        If v IsNot Nothing AndAlso v("enable") IsNot Nothing Then u.ValidEnable = CBool(v("enable"))
        If b IsNot Nothing Then u.BeginTime = b
        If e IsNot Nothing Then u.EndTime = e
        Dim rp = j("RightPlan")
        If rp IsNot Nothing AndAlso rp.Any Then
            u.PlanTemplateNo = CStr(rp(0)("planTemplateNo"))
            If rp(0)("userVerifyMode") IsNot Nothing Then u.VerifyMode = CStr(rp(0)("userVerifyMode"))
        End If
        Return Ok(url)
    End Function

    Function CardSearch(c As JToken) As Reply
        Dim emps = Wanted(c, "EmployeeNoList", "employeeNo")
        Dim nos = Wanted(c, "CardNoList", "cardNo")
        Dim all = St.Cards.Where(Function(x) (emps Is Nothing OrElse emps.Contains(x.EmployeeNo)) AndAlso (nos Is Nothing OrElse nos.Contains(x.CardNo))).ToList
        Dim status = ""
        Dim items = Page(all, c, status)
        Dim arr As New JArray
        For Each x In items
            arr.Add(New JObject From {{"employeeNo", x.EmployeeNo}, {"cardNo", x.CardNo}, {"leaderCard", ""}, {"cardType", x.CardType}})
        Next
        Return SearchResult("CardInfoSearch", c, status, items.Count, all.Count, "CardInfo", arr)
    End Function

    Function CardSetUp(j As JToken, url As String) As Reply
        Dim emp = CStr(j("employeeNo")), no = CStr(j("cardNo"))
        If String.IsNullOrEmpty(emp) OrElse String.IsNullOrEmpty(no) Then Throw New IsapiError(400, 6, "badParameters")
        If St.FindUser(emp) Is Nothing Then Throw New IsapiError(400, 6, "employeeNoNotExist")
        Dim c = St.Cards.FirstOrDefault(Function(x) x.CardNo = no)
        If c IsNot Nothing AndAlso c.EmployeeNo <> emp Then Throw New IsapiError(400, 6, "cardNoAlreadyExist")
        If c Is Nothing Then
            c = New Card With {.EmployeeNo = emp, .CardNo = no}
            St.Cards.Add(c)
        End If
        If j("cardType") IsNot Nothing Then c.CardType = CStr(j("cardType"))
        Return Ok(url)
    End Function

    ' ---- events ----
    Function TimeArg(t As JToken) As DateTimeOffset
        Dim r As DateTimeOffset
        If t Is Nothing OrElse Not DateTimeOffset.TryParse(CStr(t), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, r) Then Throw New IsapiError(400, 6, "badParameters")
        Return r
    End Function

    Function EvTime(e As AcsEv) As DateTimeOffset
        Return New DateTimeOffset(e.Time, St.TzOffset)
    End Function

    Function EventSearch(c As JToken) As Reply
        Dim major = CInt(If(c("major"), 0)), minor = CInt(If(c("minor"), 0))
        Dim t0 = TimeArg(c("startTime")), t1 = TimeArg(c("endTime"))
        Dim all = St.Events.Where(Function(e) (major = 0 OrElse e.Major = major) AndAlso (minor = 0 OrElse e.Minor = minor) AndAlso
                                              EvTime(e) >= t0 AndAlso EvTime(e) <= t1).ToList
        Dim status = ""
        Dim items = Page(all, c, status)
        Dim arr As New JArray
        For Each e In items
            Dim o As New JObject From {
                {"major", e.Major}, {"minor", e.Minor}, {"time", e.Time.ToString("yyyy-MM-ddTHH:mm:ss") & St.OffsetText()},
                {"cardNo", e.CardNo}, {"cardType", 1}, {"cardReaderNo", 1}, {"doorNo", 1}, {"employeeNoString", e.EmployeeNo},
                {"name", e.Name}, {"serialNo", e.Serial}, {"userType", "normal"}, {"currentVerifyMode", e.VerifyMode}}
            If e.Label <> "" Then o("label") = e.Label
            If e.Temperature <> "" Then o("currTemperature") = e.Temperature
            If e.Mask <> "" Then o("mask") = e.Mask
            If e.Pic IsNot Nothing Then o("pictureURL") = "http://" & Program.HttpAddr & "/pic/" & e.Serial & ".jpg"
            arr.Add(o)
        Next
        Return SearchResult("AcsEvent", c, status, items.Count, all.Count, "InfoList", arr)
    End Function

    Function EventTotal(c As JToken) As Reply
        Dim major = CInt(If(c("major"), 0)), minor = CInt(If(c("minor"), 0))
        Dim s0 = CInt(If(c("beginSerialNo"), 1)), s1 = CInt(If(c("endSerialNo"), Integer.MaxValue))
        Dim attendance = CStr(c("eventAttribute")) = "attendance"
        Dim n = St.Events.Where(Function(e) (major = 0 OrElse e.Major = major) AndAlso (minor = 0 OrElse e.Minor = minor) AndAlso
                                            e.Serial >= s0 AndAlso e.Serial <= s1 AndAlso (Not attendance OrElse e.EmployeeNo <> "")).Count
        Return Count("AcsEventTotalNum", "totalNum", n)
    End Function

    Function StorageCfg(c As JToken, url As String) As Reply
        Dim mode = CStr(c("mode"))
        If mode = "time" Then
            Dim t As DateTime
            If Not DateTime.TryParse(CStr(c("checkTime")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, t) Then Throw New IsapiError(400, 6, "badParameters")
            Dim n = St.Events.RemoveAll(Function(e) e.Time < t)
            St.CheckTime = CStr(c("checkTime"))
            Console.WriteLine("storage mode time: {0} events before {1:yyyy-MM-dd HH:mm:ss} dropped", n, t)
        ElseIf mode <> "cycle" Then
            Throw New IsapiError(400, 6, "badParameters")
        End If
        St.StorageMode = mode
        Return Ok(url)
    End Function

    ' ---- faces ----
    Function FaceCount(url As String) As Reply
        Dim arr As New JArray
        For Each l In St.Libs
            arr.Add(New JObject From {{"FDID", l.FDID}, {"faceLibType", l.LibType}, {"name", l.Name},
                                      {"recordDataNumber", St.Faces.Where(Function(f) f.FDID = l.FDID).Count}})
        Next
        Return New Reply(200, Ser(New JObject From {{"requestURL", url}, {"statusCode", 1}, {"statusString", "OK"}, {"subStatusCode", "ok"}, {"FDRecordDataInfo", arr}}))
    End Function

    Function FaceSearch(c As JObject, url As String) As Reply
        Dim fdid = CStr(c("FDID")), fpid = CStr(c("FPID"))
        Dim fl = St.FindLib(fdid)
        If fl Is Nothing OrElse (c("faceLibType") IsNot Nothing AndAlso CStr(c("faceLibType")) <> fl.LibType) Then Throw New IsapiError(400, 6, "FDIDNotExist")
        Dim all = St.Faces.Where(Function(f) f.FDID = fdid AndAlso (String.IsNullOrEmpty(fpid) OrElse f.FPID = fpid)).ToList
        Dim status = ""
        Dim items = Page(all, c, status)
        Dim arr As New JArray
        For Each f In items
            ' the picture is uploaded first, then named in the reply
            Dim n = Program.PicName("face", f.FPID)
            Dim u = St.FindUser(f.FPID)
            arr.Add(New JObject From {{"FPID", f.FPID}, {"faceURL", If(Program.Store(n, f.Pic), "/pic?" & n, "")},
                                      {"name", If(u Is Nothing, "", u.Name)}, {"modelData", ""}})
        Next
        Dim r As New JObject From {{"requestURL", url}, {"statusCode", 1}, {"statusString", "OK"}, {"subStatusCode", "ok"},
                                   {"responseStatusStrg", status}, {"numOfMatches", items.Count}, {"totalMatches", all.Count}}
        If items.Count > 0 Then r("MatchList") = arr
        Return New Reply(200, Ser(r))
    End Function

    Function FaceLibCreate(c As JObject, url As String) As Reply
        Dim fdid = CStr(c("FDID"))
        If String.IsNullOrEmpty(fdid) Then fdid = (St.Libs.Select(Function(l) Val(l.FDID)).DefaultIfEmpty(0).Max + 1).ToString
        Dim fl = St.FindLib(fdid)
        If fl Is Nothing Then
            fl = New FaceLib With {.FDID = fdid}
            St.Libs.Add(fl)
        End If
        fl.LibType = If(CStr(c("faceLibType")), "blackFD")
        fl.Name = If(CStr(c("name")), "")
        Return New Reply(200, Ser(New JObject From {{"requestURL", url}, {"statusCode", 1}, {"statusString", "OK"}, {"subStatusCode", "ok"}, {"FDID", fdid}}))
    End Function

    ' ---- system ----
    Function DeviceInfo() As Reply
        ' Device name, model, MAC address, firmware version and build are fixed texts in this
        ' stub, while a real terminal reports its own values. Only deviceID and serialNumber
        ' follow the command-line options.
        Return New Reply(200, Xml(El("DeviceInfo", El("deviceName", "Access Controller"), El("deviceID", Program.Id), El("model", "ACS-STANDIN"),
            El("serialNumber", Program.Serial), El("macAddress", "00:00:00:00:00:01"), El("firmwareVersion", "V1.0.0"),
            El("firmwareReleasedDate", "build 261215"), El("deviceType", "ACS"))))
    End Function

    ''' <summary>The address the server stores as IPAddress2 and later uses as http://address/ISAPI/...: the --http listener.</summary>
    Function ReportedAddress() As String
        Return If(Program.Port(Program.HttpAddr) = 80, Program.Host(Program.HttpAddr), Program.HttpAddr)
    End Function

    Function IpAddress() As XElement
        ' The subnet mask is a fixed value and the default gateway is the host of the listener
        ' address. On a real terminal both come from its network settings.
        Return El("IPAddress", El("ipVersion", "v4"), El("addressingType", "static"), El("ipAddress", ReportedAddress()),
                 El("subnetMask", "255.0.0.0"), El("DefaultGateway", El("ipAddress", Program.Host(Program.HttpAddr))))
    End Function

    Function NetInterface() As XElement
        Return El("NetworkInterfaceList", El("NetworkInterface", El("id", 1), IpAddress(),
                 El("Link", El("MACAddress", "00:00:00:00:00:01"), El("autoNegotiation", True), El("speed", 100), El("duplex", "full"))))
    End Function

    Function SetTime(text As String, url As String) As Reply
        Dim x = XElement.Parse(text)
        Dim lt = x.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "localTime")
        Dim tz = x.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "timeZone")
        Dim t As DateTime
        If lt Is Nothing OrElse Not DateTime.TryParse(lt.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, t) Then Throw New IsapiError(400, 6, "badParameters")
        If tz IsNot Nothing Then
            ' "CST-7:00:00" is UTC+7: the sign is reversed, as in POSIX TZ strings
            Dim mt = RegularExpressions.Regex.Match(tz.Value, "([+-])(\d{1,2}):(\d{2})")
            If Not mt.Success Then Throw New IsapiError(400, 6, "badParameters")
            St.TzOffset = New TimeSpan(CInt(mt.Groups(2).Value), CInt(mt.Groups(3).Value), 0)
            If mt.Groups(1).Value = "+" Then St.TzOffset = -St.TzOffset
            St.TimeZone = tz.Value
        End If
        ' No clock is set here, unlike a real terminal, which sets its own clock. Only the gap
        ' between the requested time and the host clock is kept, in St.ClockOffset.
        St.ClockOffset = t - DateTime.Now
        Return New Reply(200, Xml(Status(url, 1, "OK", "ok")))
    End Function
End Module
