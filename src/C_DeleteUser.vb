' Runs three kinds of removal on the device session m_lUserID. Delete_UserAll clears the
' access-control parameters in one call, and Delete_ByFaceUser deletes face data card by card as
' C_DelFace does, but with a struct local to each call. Delete_ByUser opens a
' NET_DVR_SET_CARD_CFG_V50 remote-config session announcing one record per dtZFP_Person row and
' keeps its handle in m_lSetCardCfgHandle. SendCardData then sends each card with byCardValid 0 on
' that handle. The device answers through ProcessSetGatewayCardCallback, which posts window
' messages to the Handle given at session start.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Partial Public Class C_DeleteUser
    Public m_lUserID As Integer = -1
    Public MachID As Double
    Public IP As String
    Private Main As Mainserver
    Public dtZFP_Person As DataTable
    Public m_bSendOne As Boolean = False
    '--------------------------------------------------------
    Dim m_struSelSendCardCfg As CHCNetSDK.NET_DVR_CARD_CFG_V50
    Public m_BSendSel As Boolean = False
    Public m_lSetCardCfgHandle As Integer = -1
    ''' <summary>
    ''' Holding the delegate in a field keeps it from being garbage-collected while the SDK still
    ''' holds its function pointer for later callbacks.
    ''' </summary>
    Dim g_fSetGatewayCardCallback As CHCNetSDK.RemoteConfigCallback = Nothing

    Public m_dwCardNum As UInteger = 0
    Public m_dwSendIndex As UInteger = 0
    Public m_lGetCardCfgHandle As Integer = -1


    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub
    ''' <summary>
    ''' This is the same request as C_DelAllUser.Delete_UserAll; only the log label differs.
    ''' </summary>
    Public Sub Delete_UserAll()
        Dim Param As CHCNetSDK.NET_DVR_ACS_PARAM_TYPE = New CHCNetSDK.NET_DVR_ACS_PARAM_TYPE()
        Param.dwSize = CType(Marshal.SizeOf(Param), UInteger)
        Param.dwParamType = &H1000
        Dim dwInBufferSize As UInteger = CType(Marshal.SizeOf(Param), UInteger)
        Dim InBuffer As IntPtr = Marshal.AllocHGlobal(CInt(dwInBufferSize))
        Marshal.StructureToPtr(Param, InBuffer, False)

        If (Not CHCNetSDK.NET_DVR_RemoteControl(m_lUserID, CHCNetSDK.NET_DVR_CLEAR_ACS_PARAM, InBuffer, dwInBufferSize)) Then
            Dim str As String = String.Format("NET_DVR_CLEAR_ACS_PARAM FAIL, ERROR CODE {0}", CHCNetSDK.NET_DVR_GetLastError())
            Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_All:" & Format(Now, "dd-MMM-yyy HH:mm ") & str)
        Else
            Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_All:" & Format(Now, "dd-MMM-yyy HH:mm ") & "NET_DVR_CLEAR_ACS_PARAM SUCC")
        End If
        Marshal.FreeHGlobal(InBuffer)
    End Sub
    Public Sub Delete_ByFaceUser()
        ' One struct is reused for every row, so byCardNo is cleared before each card number is
        ' copied in.
        Dim struDelCfg As New CHCNetSDK.NET_DVR_FACE_PARAM_CTRL_ByCard
        struDelCfg.Init()

        struDelCfg.dwSize = Marshal.SizeOf(struDelCfg)
        struDelCfg.byMode = 0
        ' Unlike C_DelFace, there is no Try per row: an exception ends the loop, and the later
        ' rows are not sent.
        For Each dr As DataRow In dtZFP_Person.Rows

            Array.Clear(struDelCfg.struProcessMode.byCardNo, 0, struDelCfg.struProcessMode.byCardNo.Length)
            ' Appending an empty string turns a DBNull CardProx into an empty string, which
            ' StrToByteArray skips, so the card field is sent as all zeros.
            StrToByteArray(struDelCfg.struProcessMode.byCardNo, dr("CardProx") & "")
            GetCardReaderIndex(struDelCfg.struProcessMode.byEnableCardReader)
            GetFaceIDWhenDelByCard(struDelCfg)
            Dim dwSize As Integer = struDelCfg.dwSize
            Dim ptrStruCond As IntPtr = AllocHGlobal(dwSize)
            StructureToPtr(struDelCfg, ptrStruCond, True)

            Dim bRet As Boolean = CHCNetSDK.NET_DVR_RemoteControl(m_lUserID, _
                                                                  CHCNetSDK.NET_DVR_DEL_FACE_PARAM_CFG, _
                                                                  ptrStruCond, _
                                                                  CType(dwSize, UInteger))

            If (bRet = True) Then
                Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_ByFaceUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & dr("PersonCardID") & " NET_DVR_DEL_FACE_PARAM_CFG SUCC")
            Else
                Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_ByFaceUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & dr("PersonCardID") & " NET_DVR_DEL_FACE_PARAM_CFG FAILED")
            End If

            FreeHGlobal(ptrStruCond)
        Next
    End Sub
    Private Sub GetFaceIDWhenDelByCard(ByRef struDelCfg As CHCNetSDK.NET_DVR_FACE_PARAM_CTRL_ByCard)
        struDelCfg.struProcessMode.byFaceID(0) = 1
    End Sub
    ''' <summary>
    ''' This is the same copy as C_DelFace.StrToByteArray: default code page bytes at the start of
    ''' destination, and nothing copied for an empty string or one that does not fit.
    ''' </summary>
    Public Shared Sub StrToByteArray(ByRef destination() As Byte, ByVal data As String)
        If data <> "" Then
            Dim ByteValue() As Byte
            ByteValue = System.Text.Encoding.Default.GetBytes(data)
            Dim iLen As Integer = ByteValue.Length
            If iLen > destination.Length Then
                Return
            End If
            For i As Integer = 0 To iLen - 1
                destination(i) = ByteValue(i)
            Next
        End If
    End Sub
    Private Sub GetCardReaderIndex(ByRef CardReader() As Byte)
        CardReader(0) = 1
    End Sub
    Public Sub Delete_ByUser()
        m_bSendOne = True

        m_struSelSendCardCfg = New CHCNetSDK.NET_DVR_CARD_CFG_V50
        m_struSelSendCardCfg.Init()

        Dim struSelCond As New CHCNetSDK.NET_DVR_CARD_CFG_COND
        struSelCond.dwSize = CType(Marshal.SizeOf(struSelCond), UInteger)
        ' Tells the SDK how many card records will follow on this session, one per row; 3 rows
        ' give dwCardNum 3.
        struSelCond.dwCardNum = CType(dtZFP_Person.Rows.Count, UInteger)
        struSelCond.byCheckCardNo = 1
        m_BSendSel = True

        Dim dwSize As Integer = Marshal.SizeOf(struSelCond)
        Dim ptrStruCond As IntPtr = Marshal.AllocHGlobal(dwSize)
        Marshal.StructureToPtr(struSelCond, ptrStruCond, False)

        g_fSetGatewayCardCallback = AddressOf ProcessSetGatewayCardCallback
        ' A result of -1 is logged as failure; any other value is the handle SendCardData uses for
        ' each record. Handle comes back to the callback as pUserData.
        m_lSetCardCfgHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lUserID, CHCNetSDK.NET_DVR_SET_CARD_CFG_V50, ptrStruCond, dwSize, g_fSetGatewayCardCallback, Handle)

        If (m_lSetCardCfgHandle = -1) Then
            Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_ByUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & "   NET_DVR_SET_CARD_CFG_V50 FAIL")
        Else
            Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_ByUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & "   NET_DVR_DEL_FACE_PARAM_CFG SUCC")
        End If
        ' The condition buffer is needed only for the start call, so it is freed here on both
        ' outcomes.
        Marshal.FreeHGlobal(ptrStruCond)

        ' m_BSendSel was set True above, so this block runs on each call, whatever the start
        ' result.
        If (m_BSendSel) Then
            For Each drs As DataRow In dtZFP_Person.Rows
                m_struSelSendCardCfg.dwSize = CType(Marshal.SizeOf(m_struSelSendCardCfg), UInteger)
                Dim cardNo() As Byte = New Byte(31) {}
                ' This replaces the 32-byte array. The copy length is the UTF-8 length of the card
                ' number, so the bytes left from the previous row are cleared first.
                cardNo = System.Text.Encoding.UTF8.GetBytes(drs("CardProx") & "")
                Array.Clear(m_struSelSendCardCfg.byCardNo, 0, m_struSelSendCardCfg.byCardNo.Length)
                ' Unlike StrToByteArray, there is no length check here: a card number longer than
                ' byCardNo throws.
                For index As Integer = 0 To cardNo.Length - 1
                    m_struSelSendCardCfg.byCardNo(index) = cardNo(index)
                Next

                Main.WriteText_To_Listbox(IP & "-->C_DeleteUser|Delete_ByUser:" & Format(Now, "dd-MMM-yyy HH:mm ") & drs("PersonCardID"))

                m_dwCardNum = 1
                m_dwSendIndex = 0

                m_struSelSendCardCfg.byCardValid = 0
                ' The struct is reused across rows, so the OR keeps bit 0 set from the first row
                ' on: 0 becomes 1, then 1 stays 1, and the other bits keep their values.
                m_struSelSendCardCfg.dwModifyParamType = m_struSelSendCardCfg.dwModifyParamType Or 1

                SendCardData(m_struSelSendCardCfg)

                ' Clearing the flag does not end the For Each, which is already running; every row
                ' is still sent, and the flag is False afterwards.
                m_BSendSel = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies struCardCfg into a fresh unmanaged buffer and sends it as ENUM_ACS_SEND_DATA on
    ''' m_lSetCardCfgHandle. The buffer is freed on success and failure alike, and the outcome is
    ''' not returned to the caller.
    ''' </summary>
    Private Sub SendCardData(ByVal struCardCfg As CHCNetSDK.NET_DVR_CARD_CFG_V50, Optional ByVal dwDiffTime As UInteger = 0)

        Dim dwSize As UInteger
        dwSize = CType(Marshal.SizeOf(struCardCfg), UInteger)


        Dim ptrCardCfg As IntPtr = Marshal.AllocHGlobal(CInt(dwSize))
        Marshal.StructureToPtr(struCardCfg, ptrCardCfg, False)

        If (Not (CHCNetSDK.NET_DVR_SendRemoteConfig(m_lSetCardCfgHandle, _
                                             CHCNetSDK.ENUM_ACS_SEND_DATA, _
                                             ptrCardCfg, _
                                             dwSize))) Then
            Marshal.FreeHGlobal(ptrCardCfg)
        Else
            Marshal.FreeHGlobal(ptrCardCfg)
        End If


    End Sub
    ''' <summary>
    ''' The first four bytes of lpBuffer hold the status. PROCESSING and FAILED post message 1002 to
    ''' pUserData, SUCCESS and EXCEPTION post 1001, and any other status posts nothing. PostMessage
    ''' queues the message and returns without waiting.
    ''' </summary>
    Private Sub ProcessSetGatewayCardCallback(ByVal dwType As UInteger, ByVal lpBuffer As System.IntPtr, ByVal dwBufLen As UInteger, ByVal pUserData As System.IntPtr)

        Dim dwStatus As UInteger = CType(Marshal.ReadInt32(lpBuffer), UInteger)
        If (dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_PROCESSING) Then
            Dim itemCardNo As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem()
            itemCardNo.Text = "SUCC"
            Dim strCardNoText As String = Nothing
            itemCardNo.SubItems.Add(strCardNoText)

            CHCNetSDK.PostMessage(pUserData, 1002, 0, 0)
        ElseIf (dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED) Then
            Dim itemRet As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem()
            itemRet.Text = "FAIL"
            Dim strRetText As String = Nothing

            ' On failure, two more 32-bit values are read, at offset 4 and at offset 40 (32 + 4 +
            ' 4).
            Dim dwStrNo As UInteger = CType(Marshal.ReadInt32(lpBuffer + 4), UInteger)
            Dim dwErrorNo As UInteger = CType(Marshal.ReadInt32(lpBuffer + 32 + 4 + 4), UInteger)

            CHCNetSDK.PostMessage(pUserData, 1002, 0, 0)
        ElseIf (dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS) Then
            Dim itemCallBackData As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem()
            itemCallBackData.Text = "SUCC"
            itemCallBackData.SubItems.Add("NET_DVR_SET_CARD_CFG_V50 Set finish")
            CHCNetSDK.PostMessage(pUserData, 1001, 0, 0)
        ElseIf (dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_EXCEPTION) Then
            Dim itemCallBackData As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem()
            itemCallBackData.Text = "FAIL"
            itemCallBackData.SubItems.Add("NET_DVR_SET_CARD_CFG_V50 Set FAIL")

            CHCNetSDK.PostMessage(pUserData, 1001, 0, 0)
        End If

    End Sub
End Class
