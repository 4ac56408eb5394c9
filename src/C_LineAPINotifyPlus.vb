' Sends notification messages and photos when a card is swiped at a machine, addressed by bearer
' tokens held per person, per Cmb1 group and per machine. LoadMemLine and LoadMemLineMachine fill
' two Shared dictionaries keyed by TDBName, an underscore and the card ID or serial number; they
' must run before the Map methods and the MEM_delete functions, which index those dictionaries
' directly. MapPerson_LineUID and MapMachine_LineUID look up or lazily load an entry, drop events
' not newer than its LastTime, build a Thai text and post it through SendMessages. When
' Ck_LineNotifyImage is set, photos go out through the Async Sub senders, and machine events wait
' in the entry's TimeTable until SendImageByMachine takes them by key. The MEM_delete functions
' evict entries so the next event reloads them from the database.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports XPCommonControls
Imports System.Net.Http
Public Class C_LineAPINotifyPlus

    Public LineToken As String

    Public TigerDataBase As String = ""

    Public CKSendMessages As Boolean
    Public strError As String

    Public Line_Get_content As String

    ''' <summary>
    ''' CIEn gives culture-fixed digits for the TimeTable keys built in MapMachine_LineUID and read
    ''' back by SendImageByMachine; CITH formats the dates shown in messages, with years in th-TH's
    ''' default Buddhist calendar.
    ''' </summary>
    Public CIEn As New System.Globalization.CultureInfo("en-US")
    Public CITH As New System.Globalization.CultureInfo("th-TH")

    ''' <summary>
    ''' CITH is built with New, so its DateTimeFormat can be changed here. The trailing space makes
    ''' Split return 13 entries with an empty last one, which is the array length MonthGenitiveNames
    ''' requires.
    ''' </summary>
    Sub New()
        ' Mono's th-TH has empty month names; the LINE dates use "MMMM".
        CITH.DateTimeFormat.MonthGenitiveNames = "มกราคม กุมภาพันธ์ มีนาคม เมษายน พฤษภาคม มิถุนายน กรกฎาคม สิงหาคม กันยายน ตุลาคม พฤศจิกายน ธันวาคม ".Split(" "c)
    End Sub

    ''' <summary>
    ''' Shared, so every instance reads and writes one cache. An entry is never refreshed while its
    ''' key is present; only the MEM_delete functions make the Map methods query the database again.
    ''' </summary>
    Shared Mem_LineUID As Dictionary(Of String, Line_PersonPlus)

    ''' <summary>
    ''' The INNER JOIN leaves out persons whose Cmb1ID has no ZFM_Cmb1 row, so such persons are
    ''' never cached or notified. Each row carries both the personal UID and the group UID.
    ''' </summary>
    Dim sql_person As String = "SELECT ZFP_Person.PersonCode,ZFP_Person.FnameT,ZFP_Person.LnameT,ZFP_Person.PersonCardID ,ZFP_Person.UID , ZFM_Cmb1.UID AS UIDGroup , ZFM_Cmb1.Cmb1ID FROM   " &
                  "   ZFP_Person INNER JOIN ZFM_Cmb1 ON ZFP_Person.Cmb1ID = ZFM_Cmb1.Cmb1ID "

    ''' <summary>
    ''' Does nothing once Mem_LineUID exists, so PersoncardID narrows only the first fill; later
    ''' calls with another card ID add nothing.
    ''' </summary>
    Sub LoadMemLine(Optional PersoncardID As String = "")
        If Mem_LineUID Is Nothing Then
            Mem_LineUID = New Dictionary(Of String, Line_PersonPlus)
            Dim DsUid As New DataSet
            Dim MyAdo As New Mydata(adoConn, "", "")
            Try
                ' On a new DataSet the "UID" table does not exist yet, so this throws and the
                ' empty Catch swallows it.
                DsUid.Tables("UID").Clear()
            Catch ex As Exception
            End Try
            sqlStr = sql_person
            ' Keeps a person when either the personal or the group token is set, treating NULL the
            ' same as empty.
            sqlStr &= " where (isnull(ZFP_Person.UID,'') <> '' or isnull(ZFM_Cmb1.UID,'') <> '') "
            If PersoncardID <> "" Then
                sqlStr &= " and ZFP_Person.PersonCardID='" & Replace(PersoncardID, "'", "''") & "'"
            End If
            MyAdo.GetDataset(DsUid, sqlStr, "UID", False)

            For Each dr As DataRow In DsUid.Tables("UID").Rows
                ' Repeats the SQL filter in code and also requires a non-blank card ID.
                If Trim(dr("PersonCardID") & "") <> "" And (Trim(dr("UID") & "") <> "" Or Trim(dr("UIDGroup") & "") <> "") Then

                    Try
                        ' A duplicate card ID makes Add throw; the Catch skips it, so the first
                        ' row wins. LastTime starts one minute before load, so swipes older than
                        ' that are ignored.
                        Mem_LineUID.Add(TDBName & "_" & dr("PersonCardID") & "",
                                        New Line_PersonPlus() With {.UID = dr("UID") & "", .LastTime = Date.Now.AddMinutes(-1), .Name_Surname = dr("FnameT") & " " & dr("LnameT") & "",
                                        .UIDGroup = dr("UIDGroup") & "", .DatabaseName = TDBName, .DepartmentName = dr("Cmb1ID") & ""})

                    Catch ex As Exception

                    End Try
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Shared machine cache keyed by TDBName, an underscore and the serial number, filled once by
    ''' LoadMemLineMachine or per machine by MapMachine_LineUID.
    ''' </summary>
    Shared Mem_LineMachineUID As Dictionary(Of String, Line_MachinePlus)
    Dim sql_Machine As String = " SELECT SN, UID, MachName FROM  ZFM_Machine "

    Sub LoadMemLineMachine()
        If Mem_LineMachineUID Is Nothing Then
            Mem_LineMachineUID = New Dictionary(Of String, Line_MachinePlus)
            Dim DsUid_Machine As New DataSet

            Dim MyAdo As New Mydata(adoConn, "", "")
            Try
                DsUid_Machine.Tables("UID_Machine").Clear()
            Catch ex As Exception
            End Try

            sqlStr = sql_Machine
            ' In SQL a NULL UID fails this comparison, so only machines with a non-empty token are
            ' preloaded.
            sqlStr &= " where UID <> '' "
            MyAdo.GetDataset(DsUid_Machine, sqlStr, "UID_Machine", False)

            For Each dr As DataRow In DsUid_Machine.Tables("UID_Machine").Rows

                Try
                    If Trim(dr("SN") & "") <> "" And Trim(dr("UID") & "") <> "" Then
                        ' UIDGroup and DepartmentName are always empty for machines, so
                        ' MEM_deleteDepartmentName never touches this cache.
                        Mem_LineMachineUID.Add(TDBName & "_" & dr("SN"),
                                           New Line_MachinePlus() With {.UID = dr("UID") & "", .LastTime = Date.Now.AddMinutes(-1), .MachName = dr("MachName") & "", .UIDGroup = "", .DatabaseName = TDBName, .DepartmentName = "", .LastTime_Clr = Date.Now.AddHours(6)})
                    End If

                Catch ex As Exception
                End Try

            Next
        End If


    End Sub

    ''' <summary>
    ''' Needs LoadMemLine to have run first; if Mem_LineUID is Nothing the ContainsKey call throws
    ''' and the error is only logged.
    ''' </summary>
    Sub MapPerson_LineUID(personCode As String, TimeStampR As Date, xMain As Mainserver, machname As String, temperature As String, ppath As String)
        Try
            Dim strResult As String = ""

            ' A Nothing code becomes empty so the key and SQL below still build.
            personCode = If(personCode, "")


            'หาว่าอยู่ใน Mem ไหม
            TimeStampR = New Date(TimeStampR.Year, TimeStampR.Month, TimeStampR.Day, TimeStampR.Hour, TimeStampR.Minute, 0)
            Dim dPerson As Line_PersonPlus
            ' The timestamp above is cut to the minute, so one person gets at most one notice per
            ' minute. Example: loaded at 10:05:30 sets LastTime to 10:04:30; a swipe at 10:05:10
            ' becomes 10:05:00, is newer, and is sent; a second swipe at 10:05:40 also becomes
            ' 10:05:00, is not newer, and is dropped.
            If Mem_LineUID.ContainsKey(TDBName & "_" & personCode) = True Then
                dPerson = Mem_LineUID(TDBName & "_" & personCode)
                If dPerson.LastTime >= TimeStampR Then Exit Sub
            Else
                ' Cache miss: loads the person without the token filter, so persons with no tokens
                ' are cached too and later swipes skip the query but send nothing.
                Dim DsUid As New DataSet
                Dim MyAdo As New Mydata(adoConn, "", "")
                Dim dr As DataRow
                Try
                    DsUid.Tables("UID").Clear()
                Catch ex As Exception
                End Try

                sqlStr = sql_person
                sqlStr &= "  Where ZFP_Person.PersonCardID='" & Replace(personCode, "'", "''") & "'"
                MyAdo.GetDataset(DsUid, sqlStr, "UID", False)

                If DsUid.Tables("UID").Rows.Count > 0 Then
                    dr = DsUid.Tables("UID").Rows(0)
                    Mem_LineUID.Add(TDBName & "_" & personCode,
                                 New Line_PersonPlus() With {.UID = dr("UID") & "", .LastTime = Date.Now.AddMinutes(-1), .Name_Surname = dr("FnameT") & " " & dr("LnameT") & "",
                                 .UIDGroup = dr("UIDGroup") & "", .DatabaseName = TDBName, .DepartmentName = Val(dr("Cmb1ID") & "")})

                    dPerson = Mem_LineUID(TDBName & "_" & personCode)

                Else
                    ' Unknown card IDs are not cached, so each of their swipes queries the
                    ' database again.
                    Exit Sub
                End If

            End If
            ' LastTime is stamped before any send, so a failed send does not allow a retry for the
            ' same minute.
            dPerson.LastTime = TimeStampR

            'ทำไลน์แบบบุคคล
            If chkLinePerson Then
                ' Personal notice, gated by chkLinePerson and sent with the person's own token.
                If (dPerson.UID & "") <> "" Then
                    Dim Message As String = ""
                    Message = "รหัสบัตรรูด : " & personCode & vbCrLf
                    Message &= "ชื่อ : " & dPerson.Name_Surname & vbCrLf
                    Message &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm", CITH) & vbCrLf
                    Message &= "ชื่อเครื่อง : " & machname & vbCrLf
                    ' The temperature line is added only when useTemp is on and a reading was
                    ' passed, and it ends the message without a line break.
                    If useTemp Then
                        If temperature <> "" Then
                            Message &= "อุณหภูมิ : " & temperature
                        End If
                    End If
                    xMain.WriteError_To_Listbox("เริ่มส่งไลน์แบบบุคคล รหัสบัตรรูด : " & personCode)
                    strResult = SendMessages(dPerson.UID, Message)
                    xMain.WriteError_To_Listbox("ผลการส่งแบบรายบุคคล : " & strResult)

                    ' SendImageByPerson is an Async Sub, so this returns before the upload ends
                    ' and its failures are swallowed inside it. The photo goes as a second post
                    ' after the text.
                    If Ck_LineNotifyImage Then
                        If File.Exists(ppath) Then
                            Dim fileByteArray As [Byte]() = Nothing
                            fileByteArray = File.ReadAllBytes(ppath)
                            SendImageByPerson(TimeStampR, fileByteArray, personCode & "", xMain, dPerson.UID & "")
                        End If
                    End If

                End If
            End If
            'ทำไลน์แบบ Cmb1ID
            If chkLineCmb Then
                ' Group notice, sent with the Cmb1 token; a person with both tokens produces two
                ' separate sends.
                If (dPerson.UIDGroup & "") <> "" Then
                    Dim Message As String = ""
                    Message = "รหัสบัตรรูด : " & personCode & vbCrLf
                    Message &= "ชื่อ : " & dPerson.Name_Surname & vbCrLf
                    Message &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm", CITH) & vbCrLf
                    Message &= "ชื่อเครื่อง : " & machname & vbCrLf
                    If useTemp Then
                        If temperature <> "" Then
                            Message &= "อุณหภูมิ : " & temperature
                        End If
                    End If
                    xMain.WriteError_To_Listbox("เริ่มส่งไลน์แบบ Cmb1 รหัสบัตรรูด : " & personCode)
                    strResult = SendMessages(dPerson.UIDGroup, Message)
                    xMain.WriteError_To_Listbox("ผลการส่งแบบ Cmb1 : " & strResult)
                    If Ck_LineNotifyImage Then
                        If File.Exists(ppath) Then
                            Dim fileByteArray As [Byte]() = Nothing
                            fileByteArray = File.ReadAllBytes(ppath)
                            SendImageByCmb(TimeStampR, fileByteArray, personCode, xMain, dPerson.UIDGroup & "")
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
            ' Any failure above, including a missing cache, ends here and is only logged with the
            ' current time.
            xMain.WriteError_To_Listbox("Error try 194 : " & ex.Message & " " & Format(Now, "dd-MMM-yyy HH:mm "))
        End Try
    End Sub

    Sub MapMachine_LineUIDOld(SN As String, TimeStampR As Date, temperature As String, personcode As String, Mask As String)
        Dim strResult As String = ""
        Try
            ' Val gives 0 for an empty, zero or non-numeric code, so all of these are labelled as
            ' outsiders.
            If Val(personcode & "") = 0 Then
                strResult = ":บุคคลภายนอก"
                personcode = ""
            Else
                personcode = If(personcode, "")
                strResult = ":รหัส " & personcode
            End If

            If Val(Mask & "") = 0 Then
                strResult &= ":ไม่ใส่หน้ากาก"
            Else
                strResult &= ":ใส่หน้ากาก"
            End If

            'หาว่าอยู่ใน Mem ไหม
            Dim Machine As Line_MachinePlus
            If Mem_LineMachineUID.ContainsKey(TDBName & "_" & SN) = True Then
                Machine = Mem_LineMachineUID(TDBName & "_" & SN)
                If Machine.LastTime >= TimeStampR Then Exit Sub
            Else
                Exit Sub
            End If
            Machine.LastTime = TimeStampR

            'ส่งไลน์แบบเครื่องแจ้งเตือน
            If (Machine.UID & "") <> "" Then

            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Works per serial number rather than per person, and does not cut the timestamp to the
    ''' minute, so two events in the same minute but different seconds both pass the LastTime check.
    ''' </summary>
    Sub MapMachine_LineUID(SN As String, TimeStampR As Date, temperature As String, personcode As String, Mask As String, xMain As Mainserver)
        Dim strResult As String
        Dim personName As String = ""
        Try
            ' Val reads leading digits: "00123" gives 123 and is shown as a card code, while "" or
            ' "ABC" gives 0 and is shown as an outsider.
            If Val(personcode & "") = 0 Then
                strResult = "รหัสบัตรรูด : บุคคลภายนอก"
            Else
                strResult = "รหัสบัตรรูด : " & personcode
            End If

            ' Only the exact strings "Without Mask" and "With Mask" are recognised; anything else,
            ' including empty, shows as unknown.
            If (Mask & "") = "Without Mask" Then
                Mask = "Mask : ไม่ใส่หน้ากาก"
            ElseIf (Mask & "") = "With Mask" Then
                Mask = "Mask : ใส่หน้ากาก"
            Else
                Mask = "Mask : unknown"
            End If

            'หาว่าอยู่ใน Mem ไหม
            Dim Machine As Line_MachinePlus
            If Mem_LineMachineUID.ContainsKey(TDBName & "_" & SN) = True Then
                Machine = Mem_LineMachineUID(TDBName & "_" & SN)
                If Machine.LastTime >= TimeStampR Then Exit Sub
            Else
                Dim DsUid_Machine As New DataSet
                Dim MyAdo As New Mydata(adoConn, "", "")
                Dim drM As DataRow
                Try
                    DsUid_Machine.Tables("UID_Machine").Clear()
                Catch ex As Exception
                End Try

                ' Unlike LoadMemLineMachine, this lookup has no UID filter, so a machine without a
                ' token is cached and later events skip the query.
                sqlStr = "select SN, UID, MachName FROM ZFM_Machine where SN='" & Replace(SN, "'", "''") & "'"
                MyAdo.GetDataset(DsUid_Machine, sqlStr, "UID_Machine", False)

                If DsUid_Machine.Tables("UID_Machine").Rows.Count > 0 Then
                    drM = DsUid_Machine.Tables("UID_Machine").Rows(0)
                    Mem_LineMachineUID.Add(TDBName & "_" & SN,
                                               New Line_MachinePlus() With {.UID = drM("UID") & "", .LastTime = Date.Now.AddMinutes(-1), .MachName = drM("MachName") & "", .UIDGroup = "", .DatabaseName = TDBName, .DepartmentName = "", .LastTime_Clr = Date.Now.AddHours(6)})
                    Machine = Mem_LineMachineUID(TDBName & "_" & SN)
                Else
                    Exit Sub
                End If

            End If
            ' The LastTime check above drops any event whose time is not later than the last one
            ' handled, including events that arrive out of order.
            Machine.LastTime = TimeStampR

            'ส่งไลน์แบบเครื่องแจ้งเตือน
            If (Machine.UID & "") <> "" Then
                ' Names are looked up only for positive codes; outsiders keep an empty name.
                If Val(personcode & "") > 0 Then
                    ' GetNamePerson caches only when a row is found, so a missing person yields
                    ' Nothing here, which CStr turns into an empty name, and is queried again next
                    ' time.
                    If Not Mem_NamePerson.Contains(personcode) Then
                        GetNamePerson(personcode, SendLang)
                    End If
                    Try
                        personName = CStr(Mem_NamePerson(personcode))
                    Catch ex As Exception
                        personName = ""
                    End Try

                End If


                ' Text-only mode sends now; image mode sends nothing here and only records the
                ' event for SendImageByMachine.
                If Ck_LineNotifyImage = False Then
                    Dim Message As String = ""
                    Message = strResult & vbCrLf
                    Message &= "ชื่อ : " & personName & vbCrLf
                    Message &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm:ss", CITH) & vbCrLf
                    Message &= "ชื่อเครื่อง : " & Machine.MachName & vbCrLf
                    If useTemp Then
                        If temperature <> "" Then
                            Message &= "อุณหภูมิ : " & temperature & vbCrLf
                            ' The mask line is appended only together with a temperature.
                            Message &= Mask
                        End If
                    End If
                    xMain.WriteError_To_Listbox("เริ่มส่งแบบรายเครื่อง " & strResult)
                    Dim sendResult As String = ""
                    sendResult = SendMessages(Machine.UID, Message)
                    xMain.WriteError_To_Listbox("ผลการส่งแบบรายเครื่อง : " & sendResult)
                Else
                    ' Key is the serial number, a hyphen and the 14-digit time formatted with
                    ' CIEn; SendImageByMachine must be given exactly this string as strTemp to
                    ' find the entry.
                    Dim ky = SN & "-" & TimeStampR.ToString("yyyyMMddHHmmss", CIEn)
                    ' A second event for the same key makes Add throw, and the outer Catch drops
                    ' it silently.
                    Machine.TimeTable.Add(ky, New TimeRow With {.PersonCode = personcode, .Temp = temperature})
                    xMain.WriteError_To_Listbox("Mem ส่งไลน์แบบรูปภาพ : " & ky)
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Decodes any format Bitmap accepts and re-encodes as JPEG; invalid bytes throw, which the
    ''' Async senders catch.
    ''' </summary>
    Public Function convertImage(b As Byte()) As Byte()
        Dim imageStream As Stream
        Dim imageBytes As Byte()

        imageStream = New MemoryStream(b)
        Dim sourceBitmap As New Bitmap(imageStream)
        Dim ms As New MemoryStream()
        ' Stretches to exactly 400 by 300 pixels without keeping the aspect ratio.
        Dim for400x300 As New Bitmap(sourceBitmap, 400, 300)

        for400x300.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        for400x300.Dispose()
        sourceBitmap.Dispose()

        imageBytes = ms.ToArray()
        imageStream.Close()
        imageStream.Dispose()
        ms.Close()
        ms.Dispose()
        Return imageBytes
    End Function

    ''' <summary>
    ''' Per instance, unlike the Shared caches, so each instance repeats the name queries; entries
    ''' are never removed.
    ''' </summary>
    Dim Mem_NamePerson As Hashtable = New Hashtable
    Sub GetNamePerson(p As String, lang As String)

        Dim DsP As New DataSet
        Dim MyAdo As New Mydata(adoConn, "", "")
        Try
            DsP.Tables("ZFP_Person").Clear()
        Catch ex As Exception
        End Try

        ' The {0} placeholders take lang as a column suffix, so with "T" they read FnameT and
        ' LnameT, the columns sql_person uses.
        sqlStr = "select isnull(Fname{0},'')+' '+isnull(Lname{0},'') as nname FROM ZFP_Person where PersonCardID='" + Replace(p, "'", "''") + "'"
        MyAdo.GetDataset(DsP, String.Format(sqlStr, lang), "ZFP_Person", False)
        If DsP.Tables("ZFP_Person").Rows.Count > 0 Then
            Try
                ' Add throws on an existing key; the Catch keeps the first name cached.
                Mem_NamePerson.Add(p, DsP.Tables("ZFP_Person").Rows(0)("nname") & "")
            Catch ex As Exception

            End Try

        End If


    End Sub


    ''' <summary>
    ''' Posts StrMessage with LineUID as the bearer token and returns the Thai word for success or
    ''' the exception text, which is also kept in strError.
    ''' </summary>
    Function SendMessages(LineUID As String, StrMessage As String) As String
        CKSendMessages = False
        Try
            'Post  Request
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or _
            SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            ' The SecurityProtocol set above applies to the whole process, not just this request.
            Dim url = LineNotifyURL
            Dim wc = New WebClient()
            wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            wc.Headers.Add("Authorization", "Bearer " & LineUID & "")
            'Message 
            Dim data As Byte() = Text.Encoding.UTF8.GetBytes("message=" & Net.WebUtility.UrlEncode(StrMessage) & "")
            ' WebClient throws a WebException on an error HTTP status, so a rejected token or bad
            ' request returns the exception text rather than the success word.
            wc.UploadData(New Uri(url), "POST", data)
            Return "สำเร็จ"
        Catch ex As Exception
            strError = ex.Message
            Return strError
        End Try
    End Function

    ''' <summary>
    ''' The keys are copied with ToArray first because removing from a Dictionary while enumerating
    ''' it throws.
    ''' </summary>
    Function MEM_deleteDatabase(T_DBName As String)
        For Each ky As String In (From el As KeyValuePair(Of String, Line_PersonPlus)
                                           In Mem_LineUID Where el.Value.DatabaseName = T_DBName).Select(Function(el) el.Key).ToArray
            Mem_LineUID.Remove(ky)
        Next


    End Function

    ''' <summary>
    ''' Matches DepartmentName, which holds the Cmb1ID stored at load time; both conditions must
    ''' match.
    ''' </summary>
    Function MEM_deleteDepartmentName(T_DBName As String, DepartmentName As String)
        For Each ky As String In (From el As KeyValuePair(Of String, Line_PersonPlus)
                                           In Mem_LineUID Where el.Value.DatabaseName = T_DBName And el.Value.DepartmentName = DepartmentName).Select(Function(el) el.Key).ToArray
            Mem_LineUID.Remove(ky)
        Next
    End Function

    ''' <summary>
    ''' Removes a single person so the next swipe reloads their tokens from the database.
    ''' </summary>
    Function MEM_deleteUser(T_DBName As String, personCode As String)
        If Mem_LineUID.ContainsKey(T_DBName & "_" & personCode) Then
            Mem_LineUID.Remove(T_DBName & "_" & personCode)
        End If
    End Function
    Function MEM_deleteMachine(T_DBName As String, SN As String)
        If Mem_LineMachineUID.ContainsKey(T_DBName & "_" & SN) Then
            Mem_LineMachineUID.Remove(T_DBName & "_" & SN)
        End If
    End Function


    ''' <summary>
    ''' Takes the event that MapMachine_LineUID stored under strTemp and removes it, so each stored
    ''' event sends at most one photo; an unknown key or machine exits without sending.
    ''' </summary>
    Async Sub SendImageByMachine(SN As String, TimeStampR As Date, ImagePerson As Byte(), strTemp As String, xMain As Mainserver)
        If Ck_LineNotifyImage Then
            Dim strResult As String = ""
            Dim personcode As String = ""
            Dim Temp As String = ""
            Dim personName As String = ""
            Try
                Dim Machine As Line_MachinePlus
                If Mem_LineMachineUID.ContainsKey(TDBName & "_" & SN) = True Then
                    Machine = Mem_LineMachineUID(TDBName & "_" & SN)
                    If Machine.TimeTable.ContainsKey(strTemp) Then
                        personcode = Machine.TimeTable(strTemp).PersonCode
                        Temp = Machine.TimeTable(strTemp).Temp
                        Machine.TimeTable.Remove(strTemp)
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
                ' Overwrites LastTime with this photo's time, which also moves the cut-off for
                ' later text events on this machine.
                Machine.LastTime = TimeStampR

                If Val(personcode & "") = 0 Then
                    strResult = "รหัสบัตรรูด : บุคคลภายนอก"

                Else

                    If Not Mem_NamePerson.Contains(personcode) Then
                        GetNamePerson(personcode, SendLang)
                    End If

                    strResult = "รหัสบัตรรูด : " & personcode

                    Try
                        personName = CStr(Mem_NamePerson(personcode))
                    Catch ex As Exception
                        personName = ""
                    End Try


                End If
                Dim Message As String = ""
                Message = strResult & vbCrLf
                Message &= "ชื่อ : " & personName & vbCrLf
                Message &= "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm:ss", CITH) & vbCrLf
                Message &= "ชื่อเครื่อง : " & Machine.MachName & vbCrLf

                ' Unlike the text path, the temperature line is added even when Temp is empty, and
                ' no mask line is added.
                If useTemp Then
                    Message &= "อุณหภูมิ : " & Temp
                End If

                If (Machine.UID & "") <> "" Then

                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or _
            SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                    xMain.WriteError_To_Listbox("เริ่มส่งรูป : " & personcode)
                    Dim client As New HttpClient()

                    Dim ls As String = ""

                    ' A 60-second limit for the upload; a timeout throws and is swallowed by the
                    ' empty Catch.
                    client.Timeout = New TimeSpan(0, 0, 60)
                    client.BaseAddress = New Uri(LineNotifyURL)
                    client.DefaultRequestHeaders.Add("Authorization", "Bearer " & Machine.UID) ' คีย์ไลน์
                    Dim PersonImage As Byte() = convertImage(ImagePerson)
                    Dim formContent As New MultipartFormDataContent
                    formContent.Add(New StringContent(Message), "message")
                    formContent.Add(New ByteArrayContent(PersonImage), "imageFile", Guid.NewGuid.ToString + ".jpg")

                    ' Async Sub, so the caller cannot await this post; anything thrown before or
                    ' after the await ends in the empty Catch.
                    Await client.PostAsync(LineNotifyURL, formContent)
                    xMain.WriteError_To_Listbox("ส่งรูป : " & personcode & " สำเร็จ")

                End If

            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Posts only the photo with a single-space message, since MapPerson_LineUID has already sent
    ''' the text; TimeStampR is not used.
    ''' </summary>
    Async Sub SendImageByPerson(TimeStampR As Date, ImagePerson As Byte(), personCode As String, xMain As Mainserver, UID As String)

        Dim Message As String

        Try

            Message = ""
            If (UID & "") <> "" Then

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or _
        SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                xMain.WriteError_To_Listbox("เริ่มส่งรูป : " & personCode)
                Dim client As New HttpClient()

                Dim ls As String = ""

                client.Timeout = New TimeSpan(0, 0, 60)
                client.BaseAddress = New Uri(LineNotifyURL)
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & UID) ' คีย์ไลน์

                Message = " "

                Dim formContent As New MultipartFormDataContent

                Dim PersonImage As Byte() = convertImage(ImagePerson)
                formContent.Add(New StringContent(Message), "message")
                formContent.Add(New ByteArrayContent(PersonImage), "imageFile", Guid.NewGuid.ToString + ".jpg")

                Await client.PostAsync(LineNotifyURL, formContent)

                xMain.WriteError_To_Listbox("ส่งรูป : " & personCode & " สำเร็จ")

            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same steps as SendImageByPerson but with the Cmb1 group token, called from the group branch
    ''' of MapPerson_LineUID.
    ''' </summary>
    Async Sub SendImageByCmb(TimeStampR As Date, ImagePerson As Byte(), personCode As String, xMain As Mainserver, UIDGroup As String)

        Dim Message As String

        Try

            Message = ""
            If (UIDGroup & "") <> "" Then

                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or _
        SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

                xMain.WriteError_To_Listbox("เริ่มส่งรูป : " & personCode)
                Dim client As New HttpClient()

                Dim ls As String = ""

                client.Timeout = New TimeSpan(0, 0, 60)
                client.BaseAddress = New Uri(LineNotifyURL)
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & UIDGroup) ' คีย์ไลน์

                Message = " "

                Dim formContent As New MultipartFormDataContent

                Dim PersonImage As Byte() = convertImage(ImagePerson)
                formContent.Add(New StringContent(Message), "message")
                formContent.Add(New ByteArrayContent(PersonImage), "imageFile", Guid.NewGuid.ToString + ".jpg")

                Await client.PostAsync(LineNotifyURL, formContent)

                xMain.WriteError_To_Listbox("ส่งรูป : " & personCode & " สำเร็จ")

            End If


        Catch ex As Exception

        End Try

    End Sub

End Class
