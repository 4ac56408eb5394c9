' Pushes card records to a device over the SDK's remote-config channel, one record per send. The
' records come from the rows of dtZFP_Person, or from one preselected card. SendUser opens the
' session with ProcessSetGatewayCardCallback and the form's window handle. SendFirstCard then
' fills m_struCardInfo from a template made by UpdateInterface plus each row's own values, and
' sends the first record. The device's replies reach the callback, which posts window messages
' back to the form: DefWndProc turns message 1002 into SendNextCard, which advances m_dwSendIndex,
' and message 1001 into closing the session. The send index, record count and record array are
' shared across these steps.
Imports System.Text
Imports Newtonsoft.Json

Public Class C_User
    Inherits Form

    ''' <summary>
    ''' Capacity of m_struCardInfo; dtZFP_Person may hold at most this many rows, since each row
    ''' takes the next slot.
    ''' </summary>
    Public Const iMaxCardNum As Integer = 100100

    ''' <summary>
    ''' Records prepared for the device, one per data-table row in row order; SendFirstCard fills
    ''' it, and SendNextCard and the callback read it by m_dwSendIndex.
    ''' </summary>
    Private m_struCardInfo(iMaxCardNum - 1) As CHCNetSDK.NET_DVR_CARD_CFG_V50
    Private g_fSetGatewayCardCallback   As CHCNetSDK.RemoteConfigCallback  = Nothing 'remot configuration state callback function
    ''' <summary>
    ''' -1 means no set-card session is open.
    ''' </summary>
    Private m_lSetCardCfgHandle         As Integer                      = -1
    Public m_lUserID                  As Integer                        = (-1)
    Public m_lDeviceIndex               As Integer                      = (-1)
    ''' <summary>
    ''' Number of records the session was opened for; SendNextCard stops once m_dwSendIndex reaches
    ''' it.
    ''' </summary>
    Public m_dwCardNum                  As UInteger                     = 0
    ''' <summary>
    ''' When True, SendUser opens the session for a single record and SendFirstCard sends
    ''' m_struSelSendCardCfg instead of the table rows.
    ''' </summary>
    Public m_BSendSel As Boolean = False
    ''' <summary>
    ''' Handle of a separate get-card session; message 1001 closes it alongside the set session.
    ''' </summary>
    Public m_lGetCardCfgHandle As Integer = (-1)
    Private m_struNowSendCard As CHCNetSDK.NET_DVR_CARD_CFG_V50
    Private m_struSelSendCardCfg As CHCNetSDK.NET_DVR_CARD_CFG_V50
    ''' <summary>
    ''' Index into m_struCardInfo of the record most recently sent.
    ''' </summary>
    Public m_dwSendIndex As UInteger = 0
    Public dtZFP_Person As System.Data.DataTable

    Dim Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    Public MachID As Double
    Public IP As String

    ''' <summary>
    ''' Template record: UpdateInterface rebuilds it with default values before each batch, and
    ''' SendFirstCard copies it into every slot.
    ''' </summary>
    Dim m_struCardCfg As New CHCNetSDK.NET_DVR_CARD_CFG_V50

#Region "method"

    Public Sub SendUser()
        ' Closes any earlier set-card session; the handle is reset only when the stop succeeds,
        ' and is overwritten by the start below either way.
        If -1 <> m_lSetCardCfgHandle Then
            If CHCNetSDK.NET_DVR_StopRemoteConfig(m_lSetCardCfgHandle) Then
                m_lSetCardCfgHandle = -1
            End If
        End If

        Dim struCardCond As New CHCNetSDK.NET_DVR_CARD_CFG_COND

        ' A selected card (m_BSendSel) counts as one card. Otherwise, if dtZFP_Person is Nothing,
        ' the error is swallowed and m_dwCardNum keeps its previous value.
        Try
            m_dwCardNum = If(m_BSendSel, 1, dtZFP_Person.Rows.Count)
        Catch ex As Exception

        End Try
        ' Sending always restarts from the first record.
        m_dwSendIndex = 0

        struCardCond.dwSize = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(struCardCond))
        ' The device is told up front how many records will follow in this session.
        struCardCond.dwCardNum = m_dwCardNum
        ' The integer 0 is converted to the string "0", so wLocalControllerID is set to 0.
        UInt16.TryParse(0, struCardCond.wLocalControllerID)
        struCardCond.byCheckCardNo = 1

        ' remotely set card parameters
        Dim dwSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(struCardCond)
        Dim ptrCardCond As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(dwSize)
        System.Runtime.InteropServices.Marshal.StructureToPtr(struCardCond, ptrCardCond, False)
        ' Kept in a field so the delegate is not garbage-collected while the native side still
        ' holds its pointer.
        g_fSetGatewayCardCallback = AddressOf ProcessSetGatewayCardCallback
        ' The form's window handle is passed as user data, and the callback posts its messages to
        ' it. m_lUserID selects the device session.
        m_lSetCardCfgHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lUserID, CHCNetSDK.NET_DVR_SET_CARD_CFG_V50, ptrCardCond, dwSize, g_fSetGatewayCardCallback, Me.Handle)
        If -1 = m_lSetCardCfgHandle Then
            Main.WriteText_To_Listbox(IP & "-->C_User|SendUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & "NET_DVR_SET_CARD_CFG_V50 Failed,ErrorCode:" & CHCNetSDK.NET_DVR_GetLastError())
        Else
            Main.WriteText_To_Listbox(IP & "-->C_User|SendUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & "NET_DVR_SET_CARD_CFG_V50")
        End If
        ' The condition block is released once the start call returns.
        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrCardCond)
        ' If there is no session, nothing to send, or the first record fails to send, the session
        ' is stopped here; otherwise the remaining records are driven by the callback.
        If SendFirstCard() = False Then
            CHCNetSDK.NET_DVR_StopRemoteConfig(m_lSetCardCfgHandle)
            m_lSetCardCfgHandle = -1 'stop data
        End If
    End Sub

    Private Sub ProcessSetGatewayCardCallback(dwType As UInteger, lpBuffer As IntPtr, dwBufLen As UInteger, pUserData As IntPtr)
        ' The first four bytes at lpBuffer are read as the status for every callback type.
        Dim dwStatus = CUInt(System.Runtime.InteropServices.Marshal.ReadInt32(lpBuffer))
        If CHCNetSDK.NET_SDK_CALLBACK_STATUS_PROCESSING = dwStatus Then
            Dim strTemp As String = Nothing
            ' Trailing NUL padding of the 32-byte card number is trimmed before logging.
            strTemp = String.Format(" Send SUCC,CardNO:{0}", System.Text.Encoding.UTF8.GetString(m_struCardInfo(CInt(m_dwSendIndex)).byCardNo).TrimEnd(Chr(0)))
            Main.WriteText_To_Listbox(IP & "-->C_User|ProcessSetGatewayCardCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & strTemp)
            ' Both processing and failed replies post 1002, so a failed record does not stop the
            ' batch; the next record is sent either way.
            CHCNetSDK.PostMessage(pUserData, 1002, 0, 0) 'send successfully,send the next card
        ElseIf CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED = dwStatus Then
            CHCNetSDK.PostMessage(pUserData, 1002, 0, 0) 'send successfully,send the next card
        ElseIf CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS = dwStatus Then
            ' Success and exception both post 1001, which closes the session in DefWndProc.
            Main.WriteText_To_Listbox(IP & "-->C_User|ProcessSetGatewayCardCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & " SUCC NET_DVR_SET_CARD_CFG_V50 " & "Set finish")
            CHCNetSDK.PostMessage(pUserData, 1001, 0, 0)
        ElseIf CHCNetSDK.NET_SDK_CALLBACK_STATUS_EXCEPTION = dwStatus Then
            Main.WriteText_To_Listbox(IP & "-->C_User|ProcessSetGatewayCardCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") & " FAIL NET_DVR_SET_CARD_CFG_V50 " & "Set FAIL")
            CHCNetSDK.PostMessage(pUserData, 1001, 0, 0) 'send finish
        End If
    End Sub

    Private Function SendFirstCard() As Boolean
        If -1 = m_lSetCardCfgHandle Then
            Return False
        End If
        ' A selected single record is sent once, then the flag and stored record are reset so the
        ' next call sends table rows again. SendCardData does not report its send result, so this
        ' path returns True after any send attempt.
        If m_BSendSel Then
            SendCardData(m_struSelSendCardCfg, 0)
            m_BSendSel = False
            Dim struCardCfg As New CHCNetSDK.NET_DVR_CARD_CFG_V50
            m_struSelSendCardCfg = struCardCfg
            Return True
        End If
        m_dwSendIndex = 0
        ' With zero records there is nothing to send, and SendUser closes the session.
        If Not m_dwCardNum >= 1 Then
            Return False
        End If

        ' Rebuilds the template so every row starts from the same defaults.
        UpdateInterface()


        Dim CardNumber As String

        Dim J As Integer = 0

        For Each Row As DataRow In dtZFP_Person.Rows
            ' CardProx wins when present; otherwise PersonCardID doubles as the card number. A row
            ' with an empty CardProx and PersonCardID "1234" gets card number "1234" and employee
            ' number 1234.
            If (Row("CardProx") & "") = "" Then
                CardNumber = (Row("PersonCardID") & "")
            Else
                CardNumber = (Row("CardProx") & "")
            End If
            ' Copies the template's values into this slot.
            m_struCardInfo(J) = m_struCardCfg
            ' Arrays inside a structure are references, so after the copy above this slot shares
            ' the template's byCardNo array. A fresh 32-byte buffer keeps one row's card number
            ' from overwriting the template and every other row. A card number longer than 32
            ' bytes makes CopyTo throw.
            m_struCardInfo(J).byCardNo = New Byte(31) {}
            Dim cardNoBytes As Byte() = System.Text.Encoding.[Default].GetBytes(CardNumber.ToString())
            cardNoBytes.CopyTo(m_struCardInfo(J).byCardNo, 0)
            ' Val keeps the leading number of the text, so "12A" gives 12 and non-numeric text
            ' gives 0; if the result does not parse as an unsigned integer, such as -5, TryParse
            ' sets dwEmployeeNo to 0.
            UInteger.TryParse(Val(Row("PersonCardID") & ""), m_struCardInfo(J).dwEmployeeNo)

            ' Fresh buffer for the same reason as byCardNo. A name longer than the buffer is cut
            ' to the buffer's length.
            m_struCardInfo(J).byName = New Byte(m_struCardInfo(J).byName.Length - 1) {}
            ' Name bytes use the system default encoding, the same as the card number.
            Dim nameBytes As Byte() = System.Text.Encoding.[Default].GetBytes(Row("FnameE") & "")

            Array.Copy(nameBytes, m_struCardInfo(J).byName, Math.Min(nameBytes.Length, m_struCardInfo(J).byName.Length))

            Try
                ' If StartDate is DBNull or not a date, the conversion throws before any field is
                ' set, and the begin time keeps the template's value.
                Dim SDate As Date = Row("StartDate")
                m_struCardInfo(J).struValid.struBeginTime.wYear = SDate.Year
                m_struCardInfo(J).struValid.struBeginTime.byMonth = SDate.Month
                m_struCardInfo(J).struValid.struBeginTime.byDay = SDate.Day
                m_struCardInfo(J).struValid.struBeginTime.byHour = SDate.Hour
                m_struCardInfo(J).struValid.struBeginTime.byMinute = SDate.Minute
                m_struCardInfo(J).struValid.struBeginTime.bySecond = SDate.Second

            Catch ex As Exception

            End Try

            Try

                ' Same fallback for the end time: an unreadable EndDate leaves the template's end
                ' time in place.
                Dim EDate As Date = Row("EndDate")
                m_struCardInfo(J).struValid.struEndTime.wYear = EDate.Year
                m_struCardInfo(J).struValid.struEndTime.byMonth = EDate.Month
                m_struCardInfo(J).struValid.struEndTime.byDay = EDate.Day
                m_struCardInfo(J).struValid.struEndTime.byHour = EDate.Hour
                m_struCardInfo(J).struValid.struEndTime.byMinute = EDate.Minute
                m_struCardInfo(J).struValid.struEndTime.bySecond = EDate.Second

            Catch ex As Exception

            End Try


            J += 1
        Next
        ' Only the first record is sent here; the rest go out one at a time as each reply triggers
        ' SendNextCard.
        m_struNowSendCard = m_struCardInfo(CInt(m_dwSendIndex))

        Dim dwSize As UInteger = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(m_struNowSendCard))
        Dim ptrCardCond As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(CInt(dwSize))
        System.Runtime.InteropServices.Marshal.StructureToPtr(m_struNowSendCard, ptrCardCond, False)

        ' On a failed send the block is freed, the failure logged and False returned, which makes
        ' SendUser stop the session.
        If Not CHCNetSDK.NET_DVR_SendRemoteConfig(m_lSetCardCfgHandle, CHCNetSDK.ENUM_ACS_SEND_DATA, ptrCardCond, dwSize) Then

            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrCardCond)
            'continue (the next package card)
            Dim strTemp As String = Nothing
            strTemp = String.Format("Send Fail,CardNO:{0}", System.Text.Encoding.UTF8.GetString(m_struNowSendCard.byCardNo))
            Main.WriteText_To_Listbox(IP & "-->C_User|SendFirstCard:" & Format(Now, "dd-MMM-yyy HH:mm ") & strTemp)
            Return False
        End If

        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrCardCond)
        Return True
    End Function

    Private Sub SendCardData(ByVal struCardCfg As CHCNetSDK.NET_DVR_CARD_CFG_V50, Optional ByVal dwDiffTime As UInteger = Nothing)
        If -1 = m_lSetCardCfgHandle Then
            Return
        End If

        ' Marshals one record into a temporary block and sends it; the block is freed on both
        ' outcomes, and the result is not passed back.
        Dim dwSize As UInteger = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(struCardCfg))
        Dim ptrCardCond As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(CInt(dwSize))
        System.Runtime.InteropServices.Marshal.StructureToPtr(struCardCfg, ptrCardCond, False)

        If Not CHCNetSDK.NET_DVR_SendRemoteConfig(m_lSetCardCfgHandle, CHCNetSDK.ENUM_ACS_SEND_DATA, ptrCardCond, dwSize) Then
            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrCardCond)
        Else
            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrCardCond)
        End If
    End Sub


    Private Function SendNextCard() As Boolean 'send next
        If -1 = m_lSetCardCfgHandle Then
            Return False
        End If

        ' Example with m_dwCardNum = 3: SendFirstCard sent index 0, and each 1002 message moves
        ' the index to 1 and then 2, sending those records. The third message moves it to 3, which
        ' is not below 3, so the batch is logged as complete and nothing more is sent.
        m_dwSendIndex += 1
        If Not (m_dwSendIndex < m_dwCardNum) Then 'send over
            Dim strTemp As String = Nothing
            strTemp = String.Format(" SUCC Send {0} card(s) over", m_dwCardNum)
            Main.WriteText_To_Listbox(IP & "-->C_User|SendNextCard:" & Format(Now, "dd-MMM-yyy HH:mm ") & strTemp)
            Return True
        End If
        m_struNowSendCard = m_struCardInfo(CInt(m_dwSendIndex))
        Dim dwSize As UInteger = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(m_struNowSendCard))
        Dim ptrCardCond As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(CInt(dwSize))
        System.Runtime.InteropServices.Marshal.StructureToPtr(m_struNowSendCard, ptrCardCond, False)
        ' A failed send is logged and returns False, but the session stays open.
        If Not CHCNetSDK.NET_DVR_SendRemoteConfig(m_lSetCardCfgHandle, CHCNetSDK.ENUM_ACS_SEND_DATA, ptrCardCond, dwSize) Then

            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrCardCond)
            'continue (the next package card)
            Dim strTemp As String = Nothing
            strTemp = String.Format("Send Fail,CardNO:{0}", System.Text.Encoding.UTF8.GetString(m_struNowSendCard.byCardNo).TrimEnd(Chr(0)))

            Main.WriteText_To_Listbox(IP & "-->C_User|SendNextCard:" & Format(Now, "dd-MMM-yyy HH:mm ") & strTemp)
            Return False
        End If
        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrCardCond)
        Return True

    End Function

    ''' <summary>
    ''' Resets the template record m_struCardCfg to a fixed set of defaults, and always returns
    ''' True. The card number, employee number, name and validity times set here are placeholders
    ''' that SendFirstCard overrides per row when the row supplies them.
    ''' </summary>
    Private Function UpdateInterface() As Boolean
        m_struCardCfg = New CHCNetSDK.NET_DVR_CARD_CFG_V50
        ' Init runs before any of the record's arrays are indexed below.
        m_struCardCfg.Init()
        m_struCardCfg.dwSize = CType(System.Runtime.InteropServices.Marshal.SizeOf(m_struCardCfg), UInteger)
        Dim byteCardNum As Byte() = New Byte(31) {}
        ' The placeholder card number "1" is one byte, so only the first byte of byCardNo is
        ' written.
        byteCardNum = System.Text.Encoding.UTF8.GetBytes("1")
        For i As Integer = 0 To byteCardNum.Length - 1
            m_struCardCfg.byCardNo(i) = byteCardNum(i)
        Next
        ' Each OR adds one bit to dwModifyParamType next to the fields it accompanies. The bits
        ' run 1, 2, 4 up to 1024, summing to 2047, and &HF800 further down sets the top five bits
        ' of the low 16, so the final mask is &HFFFF (65535).
        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 1
        m_struCardCfg.byCardValid = 1

        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 2
        ' This range stays in place for rows whose StartDate or EndDate cannot be read.
        m_struCardCfg.struValid.byEnable = 1
        m_struCardCfg.struValid.struBeginTime.wYear = 2019
        m_struCardCfg.struValid.struBeginTime.byMonth = 1
        m_struCardCfg.struValid.struBeginTime.byDay = 1
        m_struCardCfg.struValid.struBeginTime.byHour = 0
        m_struCardCfg.struValid.struBeginTime.byMinute = 0
        m_struCardCfg.struValid.struBeginTime.bySecond = 0


        m_struCardCfg.struValid.struEndTime.wYear = 2030
        m_struCardCfg.struValid.struEndTime.byMonth = 1
        m_struCardCfg.struValid.struEndTime.byDay = 1
        m_struCardCfg.struValid.struEndTime.byHour = 0
        m_struCardCfg.struValid.struEndTime.byMinute = 0
        m_struCardCfg.struValid.struEndTime.bySecond = 0


        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 4
        m_struCardCfg.byCardType = 1

        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 8
        ' All door flags are cleared, then only the first door is set.
        Array.Clear(m_struCardCfg.byDoorRight, 0, m_struCardCfg.byDoorRight.Length)

        m_struCardCfg.byDoorRight(0) = 1

        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 16

        m_struCardCfg.byLeaderCard = System.Convert.ToByte(0)
        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 32
        UInt32.TryParse("32", m_struCardCfg.dwMaxSwipeTime)
        UInt16.TryParse("0", m_struCardCfg.wRoomNumber)
        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 64
        Array.Clear(m_struCardCfg.byBelongGroup, 0, m_struCardCfg.byBelongGroup.Length)
        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 128

        Dim byteCardPass As Byte() = New Byte(7) {}
        ' The four bytes of "0000" go into the start of byCardPassword; the rest keeps what Init
        ' left.
        byteCardPass = System.Text.Encoding.UTF8.GetBytes("0000")
        For i As Integer = 0 To byteCardPass.Length - 1
            m_struCardCfg.byCardPassword(i) = byteCardPass(i)
        Next

        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 256

        UInt16.TryParse("1", m_struCardCfg.wCardRightPlan(0))
        UInt16.TryParse("2", m_struCardCfg.wCardRightPlan(1))
        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 512

        UInt32.TryParse("0", m_struCardCfg.dwSwipeTime)
        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or 1024
        UInt32.TryParse("0", m_struCardCfg.dwEmployeeNo)
        Int16.TryParse("0", m_struCardCfg.wFloorNumber)
        ' dwCardRight ends at 0, since OR with 0 leaves it unchanged.
        m_struCardCfg.dwCardRight = 0
        m_struCardCfg.dwCardRight = m_struCardCfg.dwCardRight Or 0

        ' This second parse replaces the 0 set above, so the template's employee number is 1.
        UInt32.TryParse("1", m_struCardCfg.dwEmployeeNo)
        m_struCardCfg.dwModifyParamType = m_struCardCfg.dwModifyParamType Or &HF800
        Dim byteCardName As Byte() = New Byte(31) {}
        ' GetBytes of an empty string yields zero bytes, so this loop, and the lock-code and
        ' room-code loops below, write nothing, and those arrays keep what Init left.
        byteCardName = System.Text.Encoding.Default.GetBytes("")
        For i As Integer = 0 To byteCardName.Length - 1
            m_struCardCfg.byName(i) = byteCardName(i)
        Next

        UInt16.TryParse("0", m_struCardCfg.wDepartmentNo)
        UInt16.TryParse("0", m_struCardCfg.wSchedulePlanNo)
        m_struCardCfg.bySchedulePlanType = 0
        m_struCardCfg.byCardModelType = 0
        UInt32.TryParse("0", m_struCardCfg.dwLockID)
        UInt32.TryParse("0", m_struCardCfg.dwCardUserId)

        Dim byteLockCode As Byte() = New Byte(7) {}
        byteLockCode = System.Text.Encoding.UTF8.GetBytes("")
        For i As Integer = 0 To byteLockCode.Length - 1
            m_struCardCfg.byLockCode(i) = byteLockCode(i)
        Next

        Dim byteRoomCode As Byte() = New Byte(7) {}
        byteRoomCode = System.Text.Encoding.UTF8.GetBytes("")
        For i As Integer = 0 To byteRoomCode.Length - 1
            m_struCardCfg.byRoomCode(i) = byteRoomCode(i)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Copies data, in the system default encoding, over the start of destination. An empty string
    ''' returns True without touching it; text longer than destination is logged and returns False
    ''' with destination unchanged. Bytes past the copied length keep their old values, so "AB" into
    ''' a 32-byte buffer sets only the first two.
    ''' </summary>
    Private Function StrToByteArray(ByRef destination As Byte(), data As String) As Boolean
        If data = "" Then
            Return True
        End If
        Dim byteArray As Byte() = System.Text.Encoding.[Default].GetBytes(data)
        If byteArray.Length > destination.Length Then
            Main.WriteText_To_Listbox(IP & "-->C_User|StrToByteArray:" & Format(Now, "dd-MMM-yyy HH:mm ") & "The length of num is exceeding")
            Return False
        End If
        For i As Integer = 0 To byteArray.Length - 1
            destination(i) = byteArray(i)
        Next
        Return True
    End Function

    Protected Overrides Sub DefWndProc(ByRef m As System.Windows.Forms.Message)


        ' Messages posted by the SDK callback arrive here, on the thread that owns the form's
        ' window.
        Select Case m.Msg
            Case 1001  'finish
                Dim dwStatus As Integer = m.WParam.ToInt32

                ' Closes both the set and get sessions; each handle is reset only when its stop
                ' succeeds.
                If -1 <> m_lSetCardCfgHandle Then
                    If CHCNetSDK.NET_DVR_StopRemoteConfig(m_lSetCardCfgHandle) Then
                        m_lSetCardCfgHandle = -1
                    End If
                End If
                If -1 <> m_lGetCardCfgHandle Then
                    If CHCNetSDK.NET_DVR_StopRemoteConfig(m_lGetCardCfgHandle) Then
                        m_lGetCardCfgHandle = -1
                    End If
                End If
            Case 1002 'successful,the next config
                ' Sends the next record; SendNextCard's return value is not used here.
                SendNextCard()
                Exit Select
            Case 1003
                Dim NowStruCardCfg As New CHCNetSDK.NET_DVR_CARD_CFG_V50
                ' WParam is read as a pointer to a card record and marshalled into a structure; a
                ' default structure is used if the object is not of that type.
                Dim ptrCardCfg As IntPtr = CType(m.WParam.ToInt32, IntPtr)
                Dim objCardCfg As Object = System.Runtime.InteropServices.Marshal.PtrToStructure(ptrCardCfg, GetType(CHCNetSDK.NET_DVR_CARD_CFG_V50))
                NowStruCardCfg = If(TypeOf objCardCfg Is CHCNetSDK.NET_DVR_CARD_CFG_V50, CType(objCardCfg, CHCNetSDK.NET_DVR_CARD_CFG_V50), New CHCNetSDK.NET_DVR_CARD_CFG_V50)
                Dim strCardNo As String = System.Text.Encoding.UTF8.GetString(NowStruCardCfg.byCardNo)
                Exit Select
            Case Else
                ' Every other message goes to the base handler so normal window processing
                ' continues.
                MyBase.DefWndProc(m)
                Exit Select
        End Select
    End Sub

#End Region
End Class
