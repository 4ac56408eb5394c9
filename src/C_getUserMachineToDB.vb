' Pulls the card list from an access terminal through the device SDK, then acts on it according to
' the mode string given to the constructor. getData_MachineToDB resets the ZFP_Person staging
' table and opens a remote-config session. Its callback posts each card record to this form's
' window, and DefWndProc turns the record into a staged row. When the terminal reports the list
' finished, the mode work is queued on the window thread. That work saves, fetches faces and
' fingerprints for, or deletes from the device the same staged rows. Both SDK handle fields use -1
' to mean no open session.
Imports SellaVex.CHCNetSDK
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text

Public Class C_getUserMachineToDB
    Inherits Form

    ''' <summary>
    ''' Handle of the card-download session; -1 when none is open, so a new download first stops any
    ''' earlier one.
    ''' </summary>
    Public m_lGetCardCfgHandle As Integer = -1
    ''' <summary>
    ''' Login ID passed to StartRemoteConfig; the follow-up face, finger and delete helpers take
    ''' Machine.m_iUserID instead.
    ''' </summary>
    Public m_lUserID As Integer = -1
    ''' <summary>
    ''' Kept in a field so the delegate handed to native code stays referenced for as long as the
    ''' session can call it.
    ''' </summary>
    Private g_fGetGatewayCardCallback As RemoteConfigCallback = Nothing
    Public m_lSetCardCfgHandle As Integer = -1

    Private Main As Mainserver
    ''' <summary>
    ''' Written as the machine link in ZFP_Person_Machine when SaveToDatabase inserts a new person.
    ''' </summary>
    Public MachID As Double
    Public IP As String
    Private Machine As C_Machine
    ''' <summary>
    ''' Holds the ZFP_Person staging table shared by DefWndProc, the save, the face and finger
    ''' loops, and the delete helpers.
    ''' </summary>
    Dim ds_ As New DataSet
    Dim da_ As New Mydata(adoConn, "", "")
    ''' <summary>
    ''' Shared row variable; DefWndProc and every For Each loop below reuse it, and all of them run
    ''' on the window thread.
    ''' </summary>
    Dim dr As DataRow
    Public FilePath_Face As String = ""
    ''' <summary>
    ''' Set to 1 to make SaveToDatabase return without touching the database.
    ''' </summary>
    Public Ck_DataBase As Integer = 0
    ''' <summary>
    ''' Mode string chosen at construction; it selects the work run after the download finishes.
    ''' </summary>
    Dim xcase_ As String
    Public Sub New(xMain As Mainserver, CMachine As C_Machine, case_ As String)
        Main = xMain
        Machine = CMachine
        xcase_ = case_
    End Sub
    ''' <summary>
    ''' Resets the staging table before a download so rows from an earlier run are not processed
    ''' again.
    ''' </summary>
    Sub getDataBase()
        ' On the first call the table does not exist yet, so Clear throws and the empty Catch
        ' ignores it.
        Try
            ds_.Tables("ZFP_Person").Clear()
        Catch ex As Exception
        End Try
        ' Selects only rows with PersonID 0, so the table gets the ZFP_Person columns that
        ' DefWndProc fills in.
        sqlStr = " SELECT  ZFP_Person.*  " &
                     "FROM   ZFP_Person " &
                     " Where   PersonID =0 "

        da_.GetDataset(ds_, sqlStr, "ZFP_Person", False)
    End Sub

    Public Sub getData_MachineToDB()
        getDataBase()
        ' Stops a session still open from an earlier call; the handle is reset only if the stop
        ' succeeds.
        If (-1 <> m_lGetCardCfgHandle) Then
            If (NET_DVR_StopRemoteConfig(m_lGetCardCfgHandle)) Then
                m_lGetCardCfgHandle = -1
            End If
        End If
        Dim struCOND As NET_DVR_CARD_CFG_COND = New NET_DVR_CARD_CFG_COND()
        struCOND.dwSize = CType(Marshal.SizeOf(struCOND), UInteger)
        struCOND.wLocalControllerID = 0 '全部
        ' Parses to UInteger.MaxValue, the largest unsigned 32-bit value.
        struCOND.dwCardNum = UInteger.Parse("FFFFFFFF", NumberStyles.HexNumber)
        struCOND.byCheckCardNo = 1
        Dim dwSize As Integer = Marshal.SizeOf(struCOND)
        Dim ptrStruCond As IntPtr = Marshal.AllocHGlobal(dwSize)
        Marshal.StructureToPtr(struCOND, ptrStruCond, False)
        g_fGetGatewayCardCallback = New RemoteConfigCallback(AddressOf ProcessGetGatewayCardCallback)

        ' The form's window Handle is passed as the user-data argument, and the callback uses it
        ' as pUserData when posting messages.
        m_lGetCardCfgHandle = NET_DVR_StartRemoteConfig(m_lUserID, NET_DVR_GET_CARD_CFG_V50, ptrStruCond, dwSize, g_fGetGatewayCardCallback, Handle)
        ' A -1 handle means the session did not start, so no callback or mode work follows and
        ' only a FAIL line is logged.
        If (m_lGetCardCfgHandle = -1) Then
            Main.WriteText_To_Listbox(IP & "-->C_getUserMachineToDB|getData_MachineToDB:" & Format(Now, "dd-MMM-yyy HH:mm ") & "-FAIL")
        Else
            Main.WriteText_To_Listbox(IP & "-->C_getUserMachineToDB|getData_MachineToDB:" & Format(Now, "dd-MMM-yyy HH:mm ") & "-SUCC")
        End If
        ' Releases the condition buffer once StartRemoteConfig has returned.
        Marshal.FreeHGlobal(ptrStruCond)
    End Sub

    Private Sub ProcessGetGatewayCardCallback(ByVal dwType As UInteger, ByVal lpBuffer As IntPtr, _
                                            ByVal dwBufLen As UInteger, ByVal pUserData As IntPtr)

        If (dwType = NET_SDK_CALLBACK_TYPE_DATA) Then
            Dim struCardInfo As New NET_DVR_CARD_CFG_V50()
            struCardInfo = CType(Marshal.PtrToStructure(lpBuffer, GetType(NET_DVR_CARD_CFG_V50)), NET_DVR_CARD_CFG_V50)
            Dim strCardNO As String = System.Text.Encoding.UTF8.GetString(struCardInfo.byCardNo)
            ' The card is copied into unmanaged memory and its pointer sent as wParam of message
            ' 1003. DefWndProc reads it back and frees it there, so the row is added on the window's
            ' message loop rather than inside the callback.
            Dim ptrCardInfo As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(struCardInfo))
            Marshal.StructureToPtr(struCardInfo, ptrCardInfo, True)
            PostMessage(pUserData, 1003, CType(ptrCardInfo, Integer), 0)
        ElseIf (dwType = NET_SDK_CALLBACK_TYPE_STATUS) Then
            ' A status callback carries a 32-bit status code at the start of lpBuffer.
            Dim dwStatus As UInteger = CType(Marshal.ReadInt32(lpBuffer), UInteger)
            ' Mode work starts only after the terminal reports the whole list finished and the
            ' window has staged every card posted before. Every step below reads the rows staged in
            ' ZFP_Person.
            If (dwStatus = NET_SDK_CALLBACK_STATUS_SUCCESS) Then
                Main.WriteText_To_Listbox(IP & "-->C_getUserMachineToDB|ProcessGetGatewayCardCallback:" &
                             Format(Now, "dd-MMM-yyy HH:mm ") & "-SUCC " & "NET_DVR_GET_CARD_CFG_V50 Get finish ")
                PostMessage(pUserData, 1002, 0, 0)
                ' Run the mode work on the window thread, after the card messages posted before it.
                BeginInvoke(New MethodInvoker(Sub()
                    ' Trace: "getuserall" saves the rows, then fetches faces, then fingers;
                    ' "alldeluser" deletes faces, then all users; any unlisted mode, e.g.
                    ' "getfaceall", only fetches faces.
                    Select Case xcase_
                        Case "delfingerall"
                            DeleteFinger()
                        Case "delallface"
                            DeleteFace()
                        Case "alldeluser"
                            DeleteFace()
                            DeleteAlluser()
                        Case Else
                            If (xcase_ = "getuserall") Then
                                SaveToDatabase()
                            End If

                            getFace()
                            If (xcase_ = "getuserall") Then
                                getFinger()
                            End If

                    End Select
                End Sub))
            ElseIf (dwStatus = NET_SDK_CALLBACK_STATUS_FAILED) Then
                ' On failure the buffer holds the status, then a 32-bit error code at offset 4,
                ' then an ANSI card number at offset 8.
                Dim dwErrCode As UInteger = CType(Marshal.ReadInt32(lpBuffer + 4), UInteger)
                Dim strCardNO As String = Marshal.PtrToStringAnsi(lpBuffer + 8)
                Main.WriteText_To_Listbox(IP & "-->C_getUserMachineToDB|ProcessGetGatewayCardCallback:" &
                                          Format(Now, "dd-MMM-yyy HH:mm ") & "-FAIL " & String.Format("NET_DVR_GET_CARD_CFG_V50 Get Failed,ErrorCode:{0},CardNo:{1}", dwErrCode, strCardNO))
                ' No mode work is queued after a failure, so the staged rows are left untouched.
                PostMessage(pUserData, 1002, 0, 0)
            End If
        End If

    End Sub

    Protected Overrides Sub DefWndProc(ByRef m As Message)
        Select Case (m.Msg)
            ' Stops both the set and get sessions, clearing each handle only when its stop
            ' succeeds.
            Case 1001
                Dim iStatus As Integer = m.WParam.ToInt32()
                If (-1 <> m_lSetCardCfgHandle) Then
                    If (NET_DVR_StopRemoteConfig(m_lSetCardCfgHandle)) Then
                        m_lSetCardCfgHandle = -1
                    End If
                End If
                If (-1 <> m_lGetCardCfgHandle) Then
                    If (NET_DVR_StopRemoteConfig(m_lGetCardCfgHandle)) Then
                        m_lGetCardCfgHandle = -1
                    End If
                End If
            ' Falls into an empty case, so the 1002 messages posted by the callback have no effect
            ' here.
            Case 1002

            Case 1003
                Try
                    Dim lpCardInfo As IntPtr = CType(m.WParam.ToInt32(), IntPtr)
                    Dim struCardInfo As New NET_DVR_CARD_CFG_V50()
                    struCardInfo = CType(Marshal.PtrToStructure(lpCardInfo, GetType(NET_DVR_CARD_CFG_V50)), NET_DVR_CARD_CFG_V50)
                    ' Freed right after copying, matching the AllocHGlobal made in the callback
                    ' for this message.
                    Marshal.FreeHGlobal(lpCardInfo)
                    Dim strCardNO As String
                    Dim Str_name As String
                    Dim str_employeeNo As String
                    Dim str_passWord As String
                    Dim struBeginTime As NET_DVR_TIME_EX
                    Dim struEndTime As NET_DVR_TIME_EX
                    Dim startDate As DateTime
                    Dim endDate As DateTime

                    strCardNO = System.Text.Encoding.UTF8.GetString(struCardInfo.byCardNo)
                    ' Fixed-size byte fields are padded with NUL bytes; trimming them keeps card
                    ' numbers, names and passwords comparable.
                    strCardNO = strCardNO.TrimEnd(Chr(0))
                    Str_name = System.Text.Encoding.UTF8.GetString(struCardInfo.byName)
                    Str_name = Str_name.TrimEnd(Chr(0))
                    str_employeeNo = struCardInfo.dwEmployeeNo.ToString()
                    str_employeeNo = str_employeeNo.TrimEnd(Chr(0))
                    str_passWord = System.Text.Encoding.UTF8.GetString(struCardInfo.byCardPassword)
                    str_passWord = str_passWord.TrimEnd(Chr(0))

                    struBeginTime = struCardInfo.struValid.struBeginTime
                    struEndTime = struCardInfo.struValid.struEndTime
                    Try
                        ' A date with invalid parts, e.g. month 0, throws here, and the default
                        ' DateTime (DateTime.MinValue) is stored instead.
                        startDate = New DateTime(struBeginTime.wYear, struBeginTime.byMonth, struBeginTime.byDay, struBeginTime.byHour, struBeginTime.byMinute, struBeginTime.bySecond)
                    Catch ex As Exception
                        startDate = New DateTime
                    End Try
                    Try
                        endDate = New DateTime(struEndTime.wYear, struEndTime.byMonth, struEndTime.byDay, struEndTime.byHour, struEndTime.byMinute, struEndTime.bySecond)
                    Catch ex As Exception
                        endDate = New DateTime
                    End Try

                    Try
                        dr = ds_.Tables("ZFP_Person").NewRow
                        ' The employee number fills both PersonCardID and PersonCode, so later
                        ' steps key on it rather than on the card number.
                        dr("PersonCardID") = str_employeeNo
                        dr("FnameE") = Str_name
                        dr("PersonCode") = str_employeeNo
                        dr("pass_Word") = str_passWord
                        dr("CardProx") = strCardNO
                        dr("StartDate") = startDate
                        dr("EndDate") = endDate
                        ds_.Tables("ZFP_Person").Rows.Add(dr)
                    Catch ex As Exception
                    End Try
                    Main.WriteText_To_Listbox(IP & "-->C_getUserMachineToDB|DefWndProc:" & Format(Now, "dd-MMM-yyy HH:mm ") & strCardNO & "-" & Str_name)
                Catch ex As Exception

                End Try
            Case Else
                MyBase.DefWndProc(m)
        End Select
    End Sub

    Sub SaveToDatabase()
        If Ck_DataBase = 1 Then Exit Sub
        Dim cls As New connExecute(0)
        Dim cnt As Integer = 0
        cls.Open()
        Dim paddedCardID As String


        ' Loops over a copy, so the normalised IDs written below do not change the staging table
        ' later read by getFace and getFinger.
        For Each dr In ds_.Tables("ZFP_Person").Copy.Rows
            ' Val drops leading zeros, e.g. "00123" becomes "123".
            dr("PersonCardID") = Val(dr("PersonCardID") & "") & ""
            If (Len(dr("PersonCardID") & "") <= Len(formatpersonCode)) Then
                ' Left-pads with zeros to the length of formatpersonCode: with length 6, "123"
                ' becomes 13 zeros plus "123", and Mid from position 16-5=11 keeps "000123".
                paddedCardID = "0000000000000" & dr("PersonCardID")
                paddedCardID = Mid(paddedCardID, paddedCardID.Length - (Len(formatpersonCode) - 1), paddedCardID.Length)
            Else
                paddedCardID = dr("PersonCardID")
            End If
            cnt = cls.ExecuteScalar("select  count(PersonID) as C  from ZFP_Person with(nolock) Where  PersonCardID= '" & paddedCardID & "' ", Nothing)
            cls.SqlParameterClear()
            ' Known people only get their password and validity dates refreshed; name and card
            ' number stay as stored.
            If cnt > 0 Then
                cls.sqlStr = "update ZFP_Person set pass_Word = ? ,StartDate=?,EndDate=?  Where  PersonCardID= ? "
                cls.cmdTxt()

                cls.sqlParameter_Value("@p1", "NV", dr("pass_Word"))
                cls.sqlParameter_Value("@p2", "DT", dr("StartDate"))
                cls.sqlParameter_Value("@p3", "DT", dr("EndDate"))
                cls.sqlParameter_Value("@p4", "NV", paddedCardID)
                cls.ExecuteNonQuery()
            Else
                Try
                    ' New people get PersonID set to the numeric ID, and Cmb1ID, Cmb2ID and
                    ' PositionID set to 1.
                    cls.sqlStr = "insert into ZFP_Person (PersonID,PersonCode,PersonCardID,FnameE,pass_Word,Cmb1ID,Cmb2ID,PositionID,StartDate,EndDate,CardProx)  " &
                         " Values(?,?,?,?,?,?,?,?,?,?,?)"
                    cls.cmdTxt()

                    cls.sqlParameter_Value("@p1", "NM", Val(dr("PersonCardID")))
                    cls.sqlParameter_Value("@p2", "NV", paddedCardID)
                    cls.sqlParameter_Value("@p3", "NV", paddedCardID)
                    cls.sqlParameter_Value("@p4", "NV", dr("FnameE"))
                    cls.sqlParameter_Value("@p5", "NV", dr("pass_Word"))
                    cls.sqlParameter_Value("@p6", "NM", 1)
                    cls.sqlParameter_Value("@p7", "NM", 1)
                    cls.sqlParameter_Value("@p8", "NM", 1)
                    cls.sqlParameter_Value("@p9", "DT", dr("StartDate"))
                    cls.sqlParameter_Value("@p10", "DT", dr("EndDate"))
                    cls.sqlParameter_Value("@p11", "NV", dr("CardProx"))
                    cls.cmdTxt()
                    cls.ExecuteNonQuery()
                Catch ex As Exception
                End Try
                ' Runs in its own Try, so the machine link is attempted even when the person
                ' insert fails.
                Try
                    cls.sqlStr = "insert into ZFP_Person_Machine (PersonCardID,MachID )  " &
                         " Values(?,?)"
                    cls.cmdTxt()

                    cls.sqlParameter_Value("@p1", "NM", Val(dr("PersonCardID") & ""))
                    cls.sqlParameter_Value("@p2", "NM", MachID)
                    cls.cmdTxt()
                    cls.ExecuteNonQuery()
                Catch ex As Exception
                End Try
            End If
        Next
        cls.Close()
    End Sub


    Sub getFace()
        Dim cls As New C_getFace(Main)
        cls.MachID = Machine.MachID
        cls.IP = Machine.IP_
        cls.m_lServerID = Machine.m_iUserID
        cls.FilePath_Face = FilePath_Face
        ' The Try wraps the whole loop, so one exception ends face fetching for all remaining
        ' rows.
        Try
            For Each dr In ds_.Tables("ZFP_Person").Copy.Rows
                cls.getFace(dr("PersonCardID") & "", dr("CardProx") & "", dr)
            Next
        Catch ex As Exception
        End Try
        cls.Dispose()
    End Sub


    Sub getFinger()
        Dim cls As New C_getFinger(Main)
        cls.MachID = Machine.MachID
        cls.IP = Machine.IP_
        cls.m_lUserID = Machine.m_iUserID
        Dim Inx As Integer

        Try
            For Each dr In ds_.Tables("ZFP_Person").Copy.Rows
                ' Requests finger indexes 1 to 10 for each person, ten calls per row.
                For Inx = 1 To 10
                    cls.get_Finger(dr("PersonCode") & "", dr("PersonCardID") & "", Inx)
                Next
            Next
        Catch ex As Exception
        End Try
        ' The callback reference is dropped before Dispose.
        cls.g_fGetFingerPrintCallback = Nothing
        cls.Dispose()
    End Sub
    Sub DeleteFinger()
        Dim cls As New C_DelFace(Main)
        cls.MachID = Machine.MachID
        cls.IP = Machine.IP_
        cls.m_lUserID = Machine.m_iUserID
        ' Both delete helpers below receive the same staging table, so they work on the card list
        ' just downloaded.
        cls.dtZFP_Person = ds_.Tables("ZFP_Person")
        cls.Delete_ByFaceUser()

        Dim cls2 As New C_sendFinger(Main)
        cls2.m_lUserID = Machine.m_iUserID
        cls2.MachID = Machine.MachID
        cls2.IP = Machine.IP_
        cls2.dtZFP_Person = ds_.Tables("ZFP_Person")
        cls2.DeleteFingerAll()
    End Sub

    Sub DeleteFace()
        Dim cls As New C_DelFace(Main)

        cls.MachID = Machine.MachID
        cls.IP = Machine.IP_
        cls.m_lUserID = Machine.m_iUserID
        cls.dtZFP_Person = ds_.Tables("ZFP_Person")
        cls.Delete_ByFaceUser()
    End Sub
    Sub DeleteAlluser()
        ' Unlike the other helpers, this one is not given the staging table.
        Dim cls As New C_DelAllUser(Main)

        cls.MachID = Machine.MachID
        cls.IP = Machine.IP_
        cls.m_lUserID = Machine.m_iUserID
        cls.Delete_UserAll()
    End Sub
End Class
