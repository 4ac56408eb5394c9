' Moves employee records between the database and access-control devices reached through
' HCEHomeCMS calls. The database-side methods read pending command rows from ZFP_CommanManchine
' and load the matching ZFP_Person rows into the shared DataSet. They then stamp those commands
' with CmdTransTime so they are not picked up again; SaveToDatabase writes users read from a
' device back into ZFP_Person and ZFP_Person_Machine. The device-side methods build a JSON body
' for an ISAPI path, let C_ConfigMethod fill struPTXML and the unmanaged block ptrCfg, send it
' with Get, Post or PutPTXMLConfig, read the reply from pOutBuffer and free the blocks. struPTXML,
' m_szUrl, ptrCfg, strTemp and m_strInputXml are shared instance state, so each request must
' finish and free its blocks before the next one starts.
Imports System.Text
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Public Class C_GetPerson

    ''' <summary>
    ''' Request descriptor handed to C_ConfigMethod and copied back after every ConfigMethod call.
    ''' Its pointer fields therefore always describe the blocks of the most recent request, which is
    ''' what the FreeHGlobal calls release.
    ''' </summary>
    Public struPTXML As New HCEHomeCMS.NET_EHOME_PTXML_PARAM
    ''' <summary>
    ''' URL byte buffer passed to and replaced by C_ConfigMethod on each request; ConfigMethodTest
    ''' replaces it with the encoded URL bytes, so its length follows the last URL.
    ''' </summary>
    Public m_szUrl As Byte() = New Byte(1023) {}
    Private strTemp As String
    Private m_strInputXml As String
    ''' <summary>
    ''' Unmanaged copy of struPTXML given to the SDK calls; every device method frees it on each
    ''' exit path that follows a successful send or failed send.
    ''' </summary>
    Private ptrCfg As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Shared DataSet whose tables ZFP_Person and ZFP_CommanManchine only exist after the first
    ''' GetDataset into them. The tables returned by the getData methods are these same objects, so
    ''' the next call on this instance clears what a caller is still holding.
    ''' </summary>
    Private ds_ As New DataSet
    Private da_ As New Mydata(adoConn, "", "")
    Dim Main As Mainserver
    ''' <summary>
    ''' Main is kept only for WriteText_To_Listbox logging in the device methods.
    ''' </summary>
    Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub
    ''' <summary>
    ''' ฟังก์ชั่นนี้ เอาไว้ดึงพนักงานที่อยู่ในเครื่องออกมา เฉพาะคำสั่งนึง ที่ ระบุ เช่น Send User 
    ''' จะแยก ส่ง ลบ ออกจากกัน
    ''' </summary>
    ''' <param name="MachID"></param>
    ''' <param name="strComman"></param>
    ''' <param name="Case_"></param>
    ''' <returns></returns>
    Public Function getDataBYUser(ByVal MachID As Double, ByVal strComman As String, ByVal Case_ As String) As DataTable

        ' On the first call the table does not exist yet, so Tables(...) returns Nothing and Clear
        ' throws; the empty Catch covers that case.
        Try
            ds_.Tables("ZFP_Person").Clear()
        Catch ex As Exception

        End Try

        Try
            ds_.Tables("ZFP_CommanManchine").Clear()
        Catch ex As Exception

        End Try

        ' Pending commands for one machine: not deleted, not yet transmitted, and CmdContent
        ' starting with strComman. For example, strComman "senduser" matches "senduser=1001".
        ' Single quotes are doubled so they stay inside the SQL literal.
        sqlStr = " select  * from ZFP_CommanManchine with(nolock) " _
            & " Where  statusDel=0 and CmdContent like '" & Replace(strComman, "'", "''") & "%' " _
            & " and  CmdTransTime is null" _
            & "  and  ZFP_CommanManchine.MachID = " & MachID

        da_.GetDataset(ds_, sqlStr, "ZFP_CommanManchine", False)

        If ds_.Tables("ZFP_CommanManchine").Rows.Count > 0 Then

            Dim row_1 As DataRow

            For Each row_1 In ds_.Tables("ZFP_CommanManchine").Rows

                Try

                    ' CmdContent is expected as a command word, then '=', then the card ID.
                    ' cmdParts(1) is the text between the first and second '='. Without any '=' the
                    ' index throws and the Try skips that row.
                    Dim cmdParts = Split(row_1!CmdContent, "=")


                    ' For "send", a person is returned only when ZFP_Person_Machine links that
                    ' card to this machine. For "del", the person is looked up by card ID alone,
                    ' because the link may already be gone.
                    If Case_ = "send" Then
                        sqlStr = " SELECT ZFP_Person.* " _
                            & " FROM ZFP_Person" _
                            & " INNER JOIN ZFP_Person_Machine ON ZFP_Person.PersonCardID =ZFP_Person_Machine.PersonCardID" _
                            & " Where  ZFP_Person.PersonCardID='" & Replace(cmdParts(1), "'", "''") & "'" _
                            & " and  ZFP_Person_Machine.MachID = " & MachID
                    End If

                    If Case_ = "del" Then
                        sqlStr = " SELECT ZFP_Person.* FROM ZFP_Person Where PersonCardID='" & Replace(cmdParts(1), "'", "''") & "'  "
                    End If

                    ' Every command row fills into the same ZFP_Person table, so the rows for all
                    ' matching commands collect there. A failed lookup for one row is skipped by
                    ' the Catch and the loop moves on.
                    da_.GetDataset(ds_, sqlStr, "ZFP_Person", False)
                Catch ex As Exception

                End Try
            Next
        End If

        ' The commands are stamped as transmitted with the same filter as the select, whether or
        ' not any person rows were found. This keeps them from being handed out again on the next
        ' poll.
        Dim xConn As New connExecute(0)
        xConn.Open()

        xConn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate() " _
        & " Where  statusDel=0 and  CmdContent like '" & Replace(strComman, "'", "''") & "%' and CmdTransTime is null and MachID= " & MachID

        xConn.cmdConnection()
        Try
            ' An update error is swallowed so the caller still gets the person table.
            xConn.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        xConn.Close()

        ' On an instance that has never filled ZFP_Person (no matching commands yet), this returns
        ' Nothing rather than an empty table.
        Return ds_.Tables("ZFP_Person")

    End Function
    ''' <summary>
    ''' Repeats getDataBYUser step for step: the same command select, the same send/del lookups and
    ''' the same stamping update, returning the shared ZFP_Person table.
    ''' </summary>
    Public Function getDataBYUserNew(ByVal MachID As Double, ByVal strComman As String, ByVal Case_ As String) As DataTable

        Try
            ds_.Tables("ZFP_Person").Clear()
        Catch ex As Exception

        End Try

        Try
            ds_.Tables("ZFP_CommanManchine").Clear()
        Catch ex As Exception

        End Try

        sqlStr = " select  * from ZFP_CommanManchine with(nolock) " _
            & " Where  statusDel=0 and CmdContent like '" & Replace(strComman, "'", "''") & "%' " _
            & " and  CmdTransTime is null" _
            & "  and  ZFP_CommanManchine.MachID = " & MachID

        da_.GetDataset(ds_, sqlStr, "ZFP_CommanManchine", False)

        If ds_.Tables("ZFP_CommanManchine").Rows.Count > 0 Then

            Dim row_1 As DataRow

            For Each row_1 In ds_.Tables("ZFP_CommanManchine").Rows

                Try

                    Dim cmdParts = Split(row_1!CmdContent, "=")


                    If Case_ = "send" Then
                        sqlStr = " SELECT ZFP_Person.* " _
                            & " FROM ZFP_Person" _
                            & " INNER JOIN ZFP_Person_Machine ON ZFP_Person.PersonCardID =ZFP_Person_Machine.PersonCardID" _
                            & " Where  ZFP_Person.PersonCardID='" & Replace(cmdParts(1), "'", "''") & "'" _
                            & " and  ZFP_Person_Machine.MachID = " & MachID
                    End If

                    If Case_ = "del" Then
                        sqlStr = " SELECT ZFP_Person.* FROM ZFP_Person Where PersonCardID='" & Replace(cmdParts(1), "'", "''") & "'  "
                    End If

                    da_.GetDataset(ds_, sqlStr, "ZFP_Person", False)
                Catch ex As Exception

                End Try
            Next
        End If

        Dim xConn As New connExecute(0)
        xConn.Open()

        xConn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate() " _
        & " Where  statusDel=0 and  CmdContent like '" & Replace(strComman, "'", "''") & "%' and CmdTransTime is null and MachID= " & MachID

        xConn.cmdConnection()
        Try
            xConn.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        xConn.Close()

        Return ds_.Tables("ZFP_Person")

    End Function
    ''' <summary>
    ''' ฟังก์ชั่นนี้เอาไว้ดึง พนักงานทั้งหมดที่มีอยู่ในเครื่อง
    ''' </summary>
    ''' <param name="MachID"></param>
    ''' <returns></returns>
    Public Function getDataUserAll(ByVal MachID As Double) As DataTable

        Dim xConn As New connExecute(0)
        Dim xCou = 0
        xConn.Open()
        ' Counts pending 'allsenduser' commands for this machine; the count alone decides whether
        ' the full user list is loaded.
        xCou = xConn.ExecuteScalar("select  count(*) as C " _
                                   & " from ZFP_CommanManchine with(nolock) " _
                                   & "Where  statusDel=0 and " _
                                   & " CmdContent='allsenduser' " _
                                   & " and  CmdTransTime is null and MachID= " & MachID & "  ", Nothing)
        ' Runs only when an 'allsenduser' command is pending for this machine; otherwise the result
        ' is Nothing. This is an exact match, unlike the prefix match in getDataBYUser.
        If xCou > 0 Then


            Try
                ds_.Tables("ZFP_Person").Clear()
            Catch ex As Exception

            End Try


            ' Every person linked to this machine through ZFP_Person_Machine, excluding card IDs
            ' that contain any character in the ก-ฮ range, ordered by card ID.
            sqlStr = " SELECT  ZFP_Person.* FROM ZFP_Person" _
                & " INNER JOIN ZFP_Person_Machine ON ZFP_Person.PersonCardID = ZFP_Person_Machine.PersonCardID "
            sqlStr = sqlStr _
                & " Where  ZFP_Person_Machine.MachID = " _
                & Val(MachID & "") _
                & " and (ZFP_Person.PersonCardID not LIKE '%[ก-ฮ]%') "

            sqlStr = sqlStr & " order by ZFP_Person.PersonCardID "


            da_.GetDataset(ds_, sqlStr, "ZFP_Person", False)

            ' Stamps only the exact 'allsenduser' commands of this machine as transmitted, on the
            ' connection opened for the count.
            xConn.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate() " _
            & " Where  statusDel=0 and  CmdContent='allsenduser' " _
            & " and  CmdTransTime is null and MachID= " & MachID
            xConn.cmdTxt()
            Try
                xConn.ExecuteNonQuery()
            Catch ex As Exception

            End Try

        End If

        xConn.Close()

        ' Callers must handle Nothing, which they get when no 'allsenduser' command was pending.
        Return If(xCou > 0, ds_.Tables("ZFP_Person"), Nothing)

    End Function
    'ฟังก์ชั่นดึงข้อมูล พนักงาน
    Public Function Get_Person(ByVal Machine As C_MachineEHome, ByVal EmployeeNo As String) As DataTable
        ' The column set matches what AddPerson fills and what SaveToDatabase reads, such as
        ' privilege_ as an integer and the two dates as DateTime.
        Dim dt_ As New DataTable
        Try
            dt_.TableName = "Employee"
            dt_.Columns.Add("PersonCardID", GetType(String))
            dt_.Columns.Add("userType", GetType(String))
            dt_.Columns.Add("doorRight", GetType(String))
            dt_.Columns.Add("belongGroup", GetType(String))
            dt_.Columns.Add("FnameE", GetType(String))
            dt_.Columns.Add("CardProx", GetType(String))
            dt_.Columns.Add("StartDate", GetType(DateTime))
            dt_.Columns.Add("EndDate", GetType(DateTime))
            dt_.Columns.Add("pass_Word", GetType(String))
            dt_.Columns.Add("privilege_", GetType(Integer))

        Catch ex As Exception

        End Try

        Try
            dt_.Clear()
        Catch ex As Exception

        End Try
        'ดึง พนักงานจำนวน ทั้งหมดออกมา
        Dim xCount = 0
        Dim strOutXML As String = ""
        Dim OutBuffLen = 0
        Dim configBuilder As C_ConfigMethod
        ' A non-empty EmployeeNo gives a single search for that number. An empty one pages through
        ' every user on the device, using Count_Person for the total.
        If EmployeeNo <> "" Then
            strTemp = "/ISAPI/AccessControl/UserInfo/Search?format=json"
            ' EmployeeNo is placed into the JSON string as it is, between quotes, with no
            ' escaping.
            m_strInputXml = "{""UserInfoSearchCond"":{""searchID"":""1"",""searchResultPosition"":0,""maxResults"":30,""EmployeeNoList"":[{""employeeNo"":""" & EmployeeNo & """}]}}"
            ' The reply buffer is 5120 bytes for this single-employee search, against 30720 for a
            ' 20-user page below.
            OutBuffLen = 5120
            configBuilder = New C_ConfigMethod(struPTXML, m_szUrl)
            configBuilder.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBuffLen)
            struPTXML = configBuilder.struPTXML
            m_szUrl = configBuilder.m_szUrl
            ' When the post fails, all four blocks are freed here and the empty table is returned;
            ' the frees at the end of the method are not reached.
            If Not HCEHomeCMS.NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
                Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                Marshal.FreeHGlobal(struPTXML.pInBuffer)
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Marshal.FreeHGlobal(ptrCfg)
                Return dt_
            End If

            Dim buffStr As String = ""

            Try
                ' The reply is read as ANSI text of dwOutSize bytes starting at pOutBuffer.
                buffStr = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return dt_
            End Try
            If Not buffStr = String.Empty Then
                ' AddPerson appends to dt_ and returns the same table, so rows from several pages
                ' collect in one table.
                dt_ = AddPerson(buffStr, dt_)

            End If


        Else


            ' Count_Person makes its own request and frees its blocks before the paging loop
            ' allocates new ones. A count of 0, which it also returns on error, still runs the
            ' loop once at position 0.
            xCount = Count_Person(Machine.m_iUserID)


            configBuilder = New C_ConfigMethod(struPTXML, m_szUrl)

            ' xPage is the searchResultPosition and steps by the page size of 20 up to xCount
            ' inclusive. With xCount 45 the positions are 0, 20 and 40 (three requests). With
            ' xCount 40 they are also 0, 20 and 40, and the last page may hold no users, which
            ' AddPerson returns from early.
            For xPage = 0 To xCount Step 20
                ' The previous page's blocks are freed before the next request; the last page's
                ' are freed after the loop.
                If xPage > 0 Then
                    Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Marshal.FreeHGlobal(ptrCfg)
                End If

                strTemp = "/ISAPI/AccessControl/UserInfo/Search?format=json"
                ' Each page is a separate request with the same searchID; only
                ' searchResultPosition changes.
                m_strInputXml = "{""UserInfoSearchCond"":{""searchID"":""1"",""searchResultPosition"":" & xPage & ",""maxResults"":20}}"
                OutBuffLen = 30720

                configBuilder.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBuffLen)
                struPTXML = configBuilder.struPTXML
                m_szUrl = configBuilder.m_szUrl

                If Not HCEHomeCMS.NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
                    ' The SDK error code is logged and the rows read from earlier pages are still
                    ' returned.
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Get_Person|Error : " & HCEHomeCMS.NET_ECMS_GetLastError)
                    Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Marshal.FreeHGlobal(ptrCfg)
                    Return dt_
                End If

                Dim buffStr As String = ""

                Try
                    buffStr = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
                Catch ex As ArgumentException
                    Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Return dt_
                End Try
                If Not buffStr = String.Empty Then
                    dt_ = AddPerson(buffStr, dt_)

                End If
                ' Lets queued window messages run between pages, since a large user list takes
                ' many round trips.
                Application.DoEvents()
            Next
        End If


        ' Releases the blocks of the last request made in either branch.
        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)

        Return dt_
    End Function
    '  "doorRight": "1",

    ' "RightPlan":[{"doorNo":1,"planTemplateNo":"1"}]
    Public Function AddPerson(ByVal strOutXML As String, ByVal DT_ As DataTable) As DataTable


        ' The reply JSON is mapped onto UserInfoSearchRoot; trailing text the parser rejects
        ' throws out of this method to the caller.
        Dim searchRoot As UserInfoSearchRoot = JsonConvert.DeserializeObject(Of UserInfoSearchRoot)(strOutXML)

        ' A reply with no matches, no total, or no UserInfo array leaves the table unchanged.
        If searchRoot.UserInfoSearch.numOfMatches = 0 Then Return DT_
        If searchRoot.UserInfoSearch.totalMatches <= 0 Then Return DT_
        If IsNothing(searchRoot.UserInfoSearch.UserInfo) Then Return DT_

        Dim dr_ As DataRow
        Dim xCou = 1
        For Each userItem As UserInfoItem In searchRoot.UserInfoSearch.UserInfo
            dr_ = DT_.NewRow

            ' Device strings can carry trailing NUL characters, which are trimmed before storage.
            ' A missing employeeNo, name, userType, doorRight, belongGroup or password is Nothing
            ' here, so TrimEnd throws and the whole call fails.
            dr_!PersonCardID = userItem.employeeNo.TrimEnd(ChrW(0)) & ""
            dr_!FnameE = userItem.name.TrimEnd(ChrW(0)) & ""

            dr_!userType = userItem.userType.TrimEnd(ChrW(0)) & ""
            dr_!doorRight = userItem.doorRight.TrimEnd(ChrW(0)) & ""
            dr_!belongGroup = userItem.belongGroup.TrimEnd(ChrW(0)) & ""

            ' The search reply supplies no card number, so CardProx is stored empty.
            dr_!CardProx = ""

            ' Dates are parsed with the cien culture; a missing or unparseable Valid time throws
            ' out of the method.
            dr_!StartDate = Date.Parse(userItem.Valid.beginTime, cien)
            dr_!EndDate = Date.Parse(userItem.Valid.endTime, cien)

            dr_!pass_Word = userItem.password.TrimEnd(ChrW(0)) & ""

            Try
                ' Reverses the Set_Person mapping: localUIRight "true" becomes privilege 14 and
                ' anything else becomes 0. A missing field throws inside the Try and also gives 0.
                If userItem.localUIRight.TrimEnd(ChrW(0)) & "" = "true" Then
                    dr_!privilege_ = 14
                Else
                    dr_!privilege_ = 0
                End If
            Catch ex As Exception
                dr_!privilege_ = 0
            End Try
            DT_.Rows.Add(dr_)

        Next

        Return DT_
    End Function
    Public Function FindplanTemplateNo(ByVal machid As String, ByVal PersonCardID As String) As String
        Dim result = ""
        ' Local ds_ and da_ shadow the fields, so this lookup leaves the shared DataSet untouched.
        Dim ds_ As New DataSet
        Dim da_ As New Mydata(adoConn, "", "")
        Try
            ds_.Tables("ZFP_Level_Door").Clear()
        Catch ex As Exception

        End Try

        ' Finds the time zone of every level that gives this person access to a door on this
        ' machine, through ZFP_Level_Person, ZFP_Level_Door and ZFP_Door.
        sqlStr = " SELECT ZFP_Door.MachID, ZFP_Level.TimeZoneID, ZFP_Level_Person.PersonCardID "
        sqlStr += " FROM ZFP_Level_Door"
        sqlStr += " INNER JOIN ZFP_Level_Person ON ZFP_Level_Door.LevelID = ZFP_Level_Person.LevelID "
        sqlStr += " INNER JOIN ZFP_Level ON ZFP_Level_Door.LevelID = ZFP_Level.LevelID "
        sqlStr += " INNER JOIN ZFP_Door ON ZFP_Level_Door.DoorID = ZFP_Door.DoorID "

        sqlStr += " where ZFP_Door.MachID=" & Val(machid & "") & " and ZFP_Level_Person.PersonCardID ='" & Replace(PersonCardID, "'", "''") & "' "
        da_.GetDataset(ds_, sqlStr, "ZFP_Level_Door", False)
        ' No rows gives "1". One row gives that TimeZoneID, or "" if it is DBNull. Several rows
        ' are joined with commas, for example TimeZoneIDs 2 and 5 give "2,5".
        If ds_.Tables("ZFP_Level_Door").Rows.Count = 0 Then
            result = "1"
        ElseIf ds_.Tables("ZFP_Level_Door").Rows.Count = 1 Then
            result = ds_.Tables("ZFP_Level_Door").Rows(0)!TimeZoneID & ""
        Else
            For Each row_2 As DataRow In ds_.Tables("ZFP_Level_Door").Rows
                If result = "" Then
                    result = row_2!TimeZoneID & ""
                Else
                    result = result & "," & row_2!TimeZoneID & ""
                End If
            Next
        End If
        Return result
    End Function
    Public Function Set_Person(ByVal Machine As C_MachineEHome,
                               ByVal EmployeeNo As String,
                               ByVal Name As String,
                               ByVal beginTime As Date,
                               ByVal endTime As Date,
                               ByVal Plan As String,
                               ByVal privilege_ As Integer,
                               ByVal pass_Word As String) As Integer


        strTemp = "/ISAPI/AccessControl/UserInfo/SetUp?format=json"

        Dim userType = "normal"
        Dim localUIRight As String

        ' privilege_ 14 is the only value that grants localUIRight; AddPerson maps it back the
        ' same way.
        If privilege_ = 14 Then
            localUIRight = "true"
        Else
            localUIRight = "false"
        End If
        ' On "acc" devices the Plan argument is ignored and replaced by the time zones found in
        ' the database for this person and machine.
        If Machine.DeviceType = "acc" Then
            Plan = FindplanTemplateNo(Machine.MachID, EmployeeNo)
        End If
        ' An empty pass_Word leaves the password key out of the body; apart from that, both bodies
        ' are the same.
        If Not pass_Word = "" Then
            ' Dates are sent in yyyy-MM-ddTHH:mm:ss form using cien. The user always gets
            ' doorRight "1" and one RightPlan for door 1 with Plan as planTemplateNo, which may be
            ' a comma list such as "2,5".
            m_strInputXml = "{""UserInfo"":{""employeeNo"":""" & EmployeeNo _
                & """,""name"":""" & Name _
                & """,""password"":""" & pass_Word _
                & """,""userType"":""" & userType _
                & """,""localUIRight"":" & localUIRight _
                & ",""Valid"":{""enable"":true,""beginTime"":""" & beginTime.ToString("yyyy-MM-ddTHH:mm:ss", cien) _
                & """,""endTime"":""" & endTime.ToString("yyyy-MM-ddTHH:mm:ss", cien) _
                & """},""doorRight"": ""1"",""RightPlan"":[{""doorNo"":1,""planTemplateNo"": """ & Plan & """,""userVerifyMode"":""fpOrCard""}]}}"

        Else
            m_strInputXml = "{""UserInfo"":{""employeeNo"":""" & EmployeeNo _
                & """,""name"":""" & Name _
                & """,""userType"":""" & userType _
                & """,""localUIRight"":" & localUIRight _
                & ",""Valid"":{""enable"":true,""beginTime"":""" & beginTime.ToString("yyyy-MM-ddTHH:mm:ss", cien) _
                & """,""endTime"":""" & endTime.ToString("yyyy-MM-ddTHH:mm:ss", cien) _
                & """},""doorRight"": ""1"",""RightPlan"":[{""doorNo"":1,""planTemplateNo"":""" & Plan & """,""userVerifyMode"":""fpOrCard""}]}}"

        End If

        Dim OutBuffLen = 5120
        Dim configBuilder As New C_ConfigMethod(struPTXML, m_szUrl)
        configBuilder.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBuffLen)
        struPTXML = configBuilder.struPTXML
        m_szUrl = configBuilder.m_szUrl

        ' Put sends the body as a setup request. On failure the SDK's last error code is logged
        ' and returned as the result.
        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Set_Person : " & EmployeeNo & "|Error : " & HCEHomeCMS.NET_ECMS_GetLastError)
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return HCEHomeCMS.NET_ECMS_GetLastError()
        End If

        Dim buffStr As String
        Try
            buffStr = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer)).ToString
        Catch ex As ArgumentException
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Return 0
        End Try
        ' Result_ stays 1 when the reply is empty or cannot be parsed. It becomes 0 when
        ' statusCode is 1, and otherwise holds the device's statusCode, so callers test for 0.
        Dim Result_ As Integer = 1
        Try
            If Not buffStr = String.Empty Then
                Dim status As ResponseStatus = JsonConvert.DeserializeObject(Of ResponseStatus)(buffStr)

                ' statusCode 1 is the device's success code.
                If 1 = status.statusCode Then '1 สำเร็จ
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> เริ่มส่งรหัสพนักงาน : " & EmployeeNo & " สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    Result_ = 0
                Else
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> เริ่มส่งรหัสพนักงาน : " & EmployeeNo & " Set Employee Failed | statusCode = " & status.statusCode & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                    Result_ = status.statusCode
                End If

            End If
        Catch ex As Exception
            ' A parse error is logged with its stack trace and the method still frees the blocks
            ' and returns Result_ (1).
            Main.WriteText_To_Listbox("Set_Person Error --> " & ex.Message & " | " & ex.StackTrace)
        End Try



        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)

        Return Result_


    End Function
    ''' <summary>
    ''' Reads the number of users stored on the device; 0 is also the result of any failure, so
    ''' callers cannot tell an empty device from an error.
    ''' </summary>
    Public Function Count_Person(ByVal m_lUserID As Integer) As Integer ' ' 'ฟังก์ชั่นนี้ ดึงจำนวน พนักงานออกมา

        Dim result = 0
        strTemp = "/ISAPI/AccessControl/UserInfo/Count?format=json"
        Dim OutBuffLen As Integer = 1024
        Dim configBuilder As New C_ConfigMethod(struPTXML, m_szUrl)
        ' Count is a GET with no body of its own; m_strInputXml still holds the body of the
        ' previous request made on this instance.
        configBuilder.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBuffLen)
        struPTXML = configBuilder.struPTXML
        m_szUrl = configBuilder.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_GetPTXMLConfig(m_lUserID, ptrCfg) Then
            Main.WriteText_To_Listbox("Count_Person|Error:" & HCEHomeCMS.NET_ECMS_GetLastError)
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return 0
        End If

        Dim strOutXML As String = String.Empty

        Try
            strOutXML = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
        Catch ex As ArgumentException
            Main.WriteText_To_Listbox("Memory Exception")
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Return 0
        End Try
        ' The count is taken from the text after the last ':' in the reply, from its first digit
        ' up to the next line feed. For a reply ending in ": 120", a line feed and "}", that gives
        ' "120", so the result is 120.
        Dim countText As String = ""
        Dim lastColon = 0
        Dim found As Boolean = False
        If Not strOutXML = String.Empty Then
            lastColon = strOutXML.LastIndexOf(":")
            For i = lastColon To strOutXML.Length - 1
                If strOutXML(i) >= "0"c AndAlso strOutXML(i) <= "9"c Then
                    For r = i To strOutXML.Length - 1
                        ' If no line feed follows the digits, as in a reply on a single line,
                        ' found stays False and the result remains 0.
                        If strOutXML(r) = vbLf Then
                            countText = strOutXML.Substring(i, r - i)
                            found = True
                            Exit For
                        End If
                    Next
                End If
                If found Then
                    result = CInt(countText)
                    Exit For
                End If
            Next

        End If
        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)

        Return result
    End Function
    Public Function Del_Person(ByVal Machine As C_MachineEHome, ByVal EmployeeNo As String) As Boolean
        ' An empty employee number sends nothing and returns False.
        If EmployeeNo = String.Empty Then Return False
        strTemp = "/ISAPI/AccessControl/UserInfo/Delete?format=json"
        ' Deletes by employee number list on terminal 1 only.
        m_strInputXml = String.Concat("{""UserInfoDelCond"":{""EmployeeNoList"":[{""employeeNo"":""" & EmployeeNo, """}],""operateType"":""byTerminal"",""terminalNoList"":[1]}}")

        Dim OutBuffLen As Integer = 1024
        Dim configBuilder As New C_ConfigMethod(struPTXML, m_szUrl)
        configBuilder.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBuffLen)
        struPTXML = configBuilder.struPTXML
        m_szUrl = configBuilder.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Del_Person|Error:" & EmployeeNo & ":NET_ECMS_PutPTXMLConfig")
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else
            Dim strOutXML As String = String.Empty

            Try
                strOutXML = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
            End Try
            If Not strOutXML = String.Empty Then
                Dim status As ResponseStatus = JsonConvert.DeserializeObject(Of ResponseStatus)(strOutXML)
                If 1 = status.statusCode Then '1 สำเร็จ
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> เริ่มลบรหัสพนักงาน :" & EmployeeNo & " สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Else
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> เริ่มลบรหัสพนักงาน : " & EmployeeNo & " Delete Employee Failed | statusCode = " & status.statusCode & " " & Now.ToString("dd-MM-yyyy HH:mm:ss"))

                End If
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            ' True means only that the Put call succeeded; a statusCode other than 1 is logged but
            ' still returns True.
            Return True
        End If

    End Function
    ''' <summary>
    ''' The Main parameter shadows the field, so messages go to the Mainserver passed in.
    ''' </summary>
    Public Function Del_PersonAll(ByVal Machine As C_MachineEHome, ByVal Main As Mainserver) As Boolean
        strTemp = "/ISAPI/AccessControl/UserInfoDetail/Delete?format=json"
        ' Asks the device to delete all users (mode "all") across terminals and orgs 1 to 4; the
        ' empty employeeNo entry is part of that body.
        m_strInputXml = "{""UserInfoDetail"":{""mode"":""all""," &
                        """EmployeeNoList"":[{""employeeNo"":""""}]," &
                        """operateType"": ""byTerminal""," &
                        """terminalNoList"": [ 1, 2, 3, 4 ]," &
                        """orgNoList"": [ 1, 2, 3, 4 ]}}"

        Dim OutBuffLen As Integer = 1024
        Dim configBuilder As New C_ConfigMethod(struPTXML, m_szUrl)
        configBuilder.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBuffLen)
        struPTXML = configBuilder.struPTXML
        m_szUrl = configBuilder.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Del_PersonAll|Error:NET_ECMS_PutPTXMLConfig")
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else
            Dim strOutXML As String = String.Empty

            Try
                strOutXML = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException

            End Try
            If Not strOutXML = String.Empty Then
                Dim status As ResponseStatus = JsonConvert.DeserializeObject(Of ResponseStatus)(strOutXML)
                If 1 = status.statusCode Then '1 สำเร็จ
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->ลบข้อมูลพนักงานทั้งหมด สำเร็จ " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
                Else
                    ' The device's errorMsg is logged on failure, yet the method still returns
                    ' True because the Put call itself succeeded.
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->ลบข้อมูลพนักงานทั้งหมด |Error !!! : " & status.errorMsg)
                End If
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            ' As in Del_Person, False is returned only when the Put call fails.
            Return True
        End If
    End Function

    'บันทึกข้อมูลพนักงาน ที่เราเช็ค ที่ได้จาก เครื่องสแกน ลงฐานข้อมูลของเรา
    Public Sub SaveToDatabase(ByVal DTPerson As DataTable, ByVal MachID As Double)

        Dim xConn As New connExecute(0)
        Dim xcou As Integer = 0
        Dim xID As String
        xConn.Open()
        For Each row_1 As DataRow In DTPerson.Rows

            xID = row_1!PersonCardID & ""
            ' A card ID already in ZFP_Person is updated; otherwise a new person row is created.
            xcou = xConn.ExecuteScalar("select  count(PersonID) as C " _
                                       & " from ZFP_Person with(nolock) Where PersonCardID= '" & Replace(xID, "'", "''") & "' ", Nothing)


            ' Clears parameters left from the previous row before new ones are added.
            xConn.SqlParameterClear()
            If xcou > 0 Then

                ' Only the password, the two dates and the privilege are refreshed; the name is
                ' not. The three ? markers are filled by the three parameters added below, in
                ' order.
                xConn.sqlStr = "update ZFP_Person set pass_Word = '" & Replace(row_1!pass_Word & "", "'", "''") _
                    & "',StartDate=?,EndDate=?,privilege_=?  Where PersonCardID= '" & Replace(xID, "'", "''") & "' "

                xConn.cmdTxt()
                xConn.sqlParameter_Value("@p1", "DT", row_1!StartDate)
                xConn.sqlParameter_Value("@p2", "DT", row_1!EndDate)
                xConn.sqlParameter_Value("@p3", "NM", Val(row_1!privilege_ & ""))
                Try
                    xConn.ExecuteNonQuery()
                Catch ex As Exception

                End Try

                ' The link to this machine is inserted whether or not it exists already; any error
                ' is swallowed so the loop continues with the next row.
                Try
                    xConn.sqlStr = "insert into ZFP_Person_Machine (PersonCardID,MachID) Values(?,?)"
                    xConn.cmdTxt()

                    xConn.sqlParameter_Value("@p1", "NV", row_1!PersonCardID & "")
                    xConn.sqlParameter_Value("@p2", "NM", MachID)

                    xConn.ExecuteNonQuery()
                Catch ex As Exception

                End Try
            Else

                Dim newPersonID As String
                ' The new PersonID is the highest existing PersonID plus 1, for example 57 gives
                ' 58. An empty table or a failed read gives "1".
                sqlStr = " select top 1 PersonID From ZFP_Person order by PersonID desc "
                xConn.sqlStr = sqlStr
                xConn.cmdTxt()
                Try
                    newPersonID = (CDbl(xConn.ExecuteScalar("", Nothing)) + 1)
                Catch ex As Exception
                    newPersonID = "1"
                End Try


                Try

                    ' ถ้าใส่ไปแล้ว จะ ไม่ให้ใสช้ำ
                    xConn.sqlStr = "insert into ZFP_Person (PersonID,PersonCode,PersonCardID,FnameE,pass_Word,Cmb1ID,Cmb2ID,PositionID,StartDate,EndDate,CardProx,privilege_)  " _
                        & " Values(?,?,?,?,?,?,?,?,?,?,?,?)"
                    xConn.cmdTxt()

                    ' The card ID is used as both PersonCode and PersonCardID, and Cmb1ID, Cmb2ID
                    ' and PositionID default to 1.
                    xConn.sqlParameter_Value("@p1", "NM", Val(newPersonID))
                    xConn.sqlParameter_Value("@p2", "NV", xID)
                    xConn.sqlParameter_Value("@p3", "NV", xID)
                    xConn.sqlParameter_Value("@p4", "NV", row_1!FnameE & "")
                    xConn.sqlParameter_Value("@p5", "NV", row_1!pass_Word & "")

                    xConn.sqlParameter_Value("@p6", "NM", 1)
                    xConn.sqlParameter_Value("@p7", "NM", 1)
                    xConn.sqlParameter_Value("@p8", "NM", 1)

                    xConn.sqlParameter_Value("@p9", "DT", row_1!StartDate)
                    xConn.sqlParameter_Value("@p10", "DT", row_1!EndDate)
                    xConn.sqlParameter_Value("@p11", "NV", row_1!CardProx & "")
                    xConn.sqlParameter_Value("@p12", "NM", Val(row_1!privilege_ & ""))

                    xConn.ExecuteNonQuery()
                Catch ex As Exception

                End Try

                xConn.SqlParameterClear()

                Try
                    ' Links the new person to this machine. Unlike the update branch, the values
                    ' are placed in the SQL text here, with quotes doubled.
                    xConn.sqlStr = "insert into ZFP_Person_Machine (PersonCardID,MachID) Values('" & Replace(xID, "'", "''") & "'," & MachID & ")"

                    xConn.cmdTxt()

                    xConn.ExecuteNonQuery()

                Catch ex As Exception

                End Try

            End If

        Next

        xConn.Close()

    End Sub
    ''' <summary>
    ''' Fills struPTXML and ptrCfg for one request directly, without C_ConfigMethod; the blocks it
    ''' allocates are left for the caller to free after the SDK call.
    ''' </summary>
    Public Sub ConfigMethodTest(ByVal strTemp As String, ByVal m_strInputXml As String, ByVal OutBufferLen As Integer)
        Dim InBuf(strTemp.Length - 1) As Byte

        ' The URL is encoded with the system default ANSI code page, while the body below is
        ' encoded as UTF-8.
        m_szUrl = Encoding.Default.GetBytes(strTemp)
        struPTXML.pRequestUrl = Marshal.AllocHGlobal(m_szUrl.Length)
        Marshal.Copy(m_szUrl, 0, struPTXML.pRequestUrl, m_szUrl.Length)
        struPTXML.dwRequestUrlLen = m_szUrl.Length

        strTemp = m_strInputXml
        ' An empty body, or Nothing since VB compares it equal to "", gives a null input pointer
        ' with size 0.
        If "" = strTemp Then
            struPTXML.pInBuffer = IntPtr.Zero
            struPTXML.dwInSize = 0
        Else
            InBuf = System.Text.Encoding.UTF8.GetBytes(strTemp)
            struPTXML.pInBuffer = Marshal.AllocHGlobal(InBuf.Length)
            Marshal.Copy(InBuf, 0, struPTXML.pInBuffer, InBuf.Length)
            struPTXML.dwInSize = InBuf.Length
        End If

        struPTXML.pOutBuffer = Marshal.AllocHGlobal(OutBufferLen)
        ' The reply buffer is zero-filled, so a reply shorter than the buffer is followed by NUL
        ' bytes, which readers trim away.
        For indexVar As Integer = 0 To OutBufferLen - 1
            Marshal.WriteByte(struPTXML.pOutBuffer, indexVar, 0)
        Next
        struPTXML.dwOutSize = OutBufferLen
        ' The struct carries 32 reserved bytes, set to zeros here.
        Dim byRes(31) As Byte

        struPTXML.byRes = byRes
        Try
            ' ptrCfg receives an unmanaged copy of the finished struct. The Catch frees the blocks
            ' allocated so far if the struct cannot be marshaled.
            ptrCfg = Marshal.AllocHGlobal(Marshal.SizeOf(struPTXML))
            Marshal.StructureToPtr(struPTXML, ptrCfg, True)
        Catch ex As ArgumentException
            MessageBox.Show("Memory Exception")
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return
        End Try
    End Sub

End Class
