' Loads fingerprint templates for one machine from the database and pushes them to an
' access-control device through CHCNetSDK remote-config sessions. It also deletes a card's
' fingerprints the same way. getPerson queries the templates, and AddFinger packs each row into a
' NET_DVR_FINGER_PRINT_CFG_V50 record in slot 0 of m_struRecordCardCfg. SendFinger then opens a
' set session whose first record goes out through SendFirstCard, and from there each callback to
' ProcessSetFingerPrintCfgCallbackData calls SendNextFingerPrint, which walks m_iSendIndex up to
' iItemCount. DeleteFingerAll and DeleteFinger open one delete session per card, reported through
' ProcessDelFingerPrintCallback, and outcomes are written as lines through
' Main.WriteText_To_Listbox.
Imports System.Runtime.InteropServices

Public Class C_sendFinger
    Inherits Form
    ''' <summary>
    ''' iMaxCardNum sizes m_struRecordCardCfg to 1000 slots, indices 0 to 999, though getPerson only
    ''' ever fills slot 0.
    ''' </summary>
    Public Const iMaxCardNum As Integer = 1000
    ''' <summary>
    ''' Device login id passed to NET_DVR_StartRemoteConfig; nothing in this class assigns it, so
    ''' the caller has to set it before getPerson or DeleteFinger.
    ''' </summary>
    Public m_lUserID As Int32 = -1
    ''' <summary>
    ''' Template whose byEnableCardReader and byLeaderFP arrays are handed by reference to every
    ''' record AddFinger builds, and whose reader array also goes to the delete condition, so writes
    ''' to its element 0 reach them all.
    ''' </summary>
    Public m_struFingerPrintOne As New CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50
    Public m_struRecordCardCfg(iMaxCardNum - 1) As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50 '发送数据结构体数组

    ''写全局变量
    Private g_fSetFingerPrintCallback As CHCNetSDK.RemoteConfigCallback = Nothing
    ''' <summary>
    ''' Handle of the open set session, -1 when none; SendFirstCard and SendNextFingerPrint send
    ''' nothing while it is -1, and SendFinger stops any session it still holds before starting the
    ''' next.
    ''' </summary>
    Public m_lSetFingerPrintCfgHandle As Int32 = -1
    ''' <summary>
    ''' Index into m_struRecordCardCfg of the record last sent in the current session; reset to 0 by
    ''' SendFinger and SendFirstCard, advanced by SendNextFingerPrint.
    ''' </summary>
    Public m_iSendIndex As Int32 = -1
    ''' <summary>
    ''' Number of records queued for the current session; getPerson sets it to 1 around each
    ''' SendFinger call and back to 0 afterwards, and it becomes dwFingerPrintNum and
    ''' SendNextFingerPrint's upper bound.
    ''' </summary>
    Dim iItemCount As Integer = 0

    Dim Main As Mainserver
    ''' <summary>
    ''' Machine id concatenated into getPerson's WHERE clause; IP only prefixes log lines.
    ''' </summary>
    Public MachID As Double
    Public IP As String
    ''' <summary>
    ''' Rows read by DeleteFingerAll; must be assigned before that call.
    ''' </summary>
    Public dtZFP_Person As DataTable

    Sub New(ByVal xMain As Mainserver)
        Main = xMain
        ' Init runs once here, before AddFinger, SendFinger and DeleteFinger read or write
        ' m_struFingerPrintOne's arrays.
        m_struFingerPrintOne.Init()
    End Sub
    ''' <summary>
    ''' Sends the templates of every person linked to MachID, or of one card when PersonCode is
    ''' given. Each row goes out in a session of its own: the record is stored in slot 0, iItemCount
    ''' becomes 1 for SendFinger and is reset to 0, so three rows mean three start-and-send cycles,
    ''' each ending the previous one.
    ''' </summary>
    Public Sub getPerson(ByVal PersonCode As String)
        Dim DS As New DataSet
        Dim MyData As New Mydata(adoConn, "", "")
        iItemCount = 0
        Try
            DS.Tables("ZFP_Person").Clear()
        Catch ex As Exception
        End Try
        sqlStr = " SELECT ZFP_Person.PersonCode, ZFP_BioTemplate.PersonCardID, ZFP_BioTemplate.TemplateNo, ZFP_BioTemplate.TemplateIndex, ZFP_BioTemplate.Template, ZFP_Person_Machine.MachID  FROM ZFP_Person INNER JOIN ZFP_BioTemplate ON ZFP_Person.PersonCardID = ZFP_BioTemplate.PersonCardID INNER JOIN ZFP_Person_Machine ON ZFP_BioTemplate.PersonCardID = ZFP_Person_Machine.PersonCardID  Where ZFP_Person_Machine.MachID = " & MachID
        If PersonCode <> "" Then
            ' Val turns the code into a number, so "0012" adds "=12" and non-numeric text adds
            ' "=0"; an empty PersonCode adds no filter and selects every template for the machine.
            sqlStr = sqlStr & " and ZFP_BioTemplate.PersonCardID =" & Val(PersonCode & "") & " "
        End If

        ' The loop below reads the table by the same name passed here.
        MyData.GetDataset(DS, sqlStr, "ZFP_Person", False)
        For Each Row As DataRow In DS.Tables("ZFP_Person").Rows
            ' 512 goes in as the fingerprint length and the employee number is left empty; the
            ' template column is the byte array copied into byFingerData.
            m_struRecordCardCfg(iItemCount) = AddFinger(Row("PersonCardID"), 512, Row("TemplateNo"), "", Row("Template"))
            iItemCount += 1
            SendFinger()
            iItemCount = 0
        Next
    End Sub
    ''' <summary>
    ''' Builds one fingerprint record from strings: card and employee numbers are copied as UTF-8
    ''' bytes into 32-byte fields with the rest left zero, numeric fields go through TryParse so
    ''' unparsable text leaves 0, and the template is copied into the 768-byte byFingerData.
    ''' </summary>
    Private Function AddFinger(PersonCard As String, DataLength As String, FingerPrintNumber As String, EmployeeNo As String, templateData As Byte()) As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50
        Dim FingerPrintCardInfo As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50
        FingerPrintCardInfo = New CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50
        FingerPrintCardInfo.byCardNo = New Byte(31) {}
        FingerPrintCardInfo.byEmployeeNo = New Byte(31) {}
        FingerPrintCardInfo.byEnableCardReader = New Byte(511) {}
        FingerPrintCardInfo.byLeaderFP = New Byte(255) {}
        FingerPrintCardInfo.byFingerData = New Byte(767) {}
        ' dwSize carries the marshalled size of the whole struct, computed after its arrays exist.
        FingerPrintCardInfo.dwSize = CType(Marshal.SizeOf(FingerPrintCardInfo), UInt32)

        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PersonCard)
        For i As Integer = 0 To byteArray.Length - 1
            If (i > FingerPrintCardInfo.byCardNo.Length) Then
                Return FingerPrintCardInfo
            End If
            FingerPrintCardInfo.byCardNo(i) = byteArray(i)
        Next

        UInt32.TryParse(DataLength, FingerPrintCardInfo.dwFingerPrintLen)
        ' These are array references, not copies, so later writes to m_struFingerPrintOne's arrays
        ' made before marshalling show up in this record.
        FingerPrintCardInfo.byEnableCardReader = m_struFingerPrintOne.byEnableCardReader
        FingerPrintCardInfo.byLeaderFP = m_struFingerPrintOne.byLeaderFP
        ' A number outside 0 to 255 or non-numeric text fails the parse and leaves byFingerPrintID
        ' at 0; "3" gives 3.
        Byte.TryParse(FingerPrintNumber, FingerPrintCardInfo.byFingerPrintID)
        FingerPrintCardInfo.byFingerType = 0    '普通

        byteArray = System.Text.Encoding.UTF8.GetBytes(EmployeeNo)
        For i As Integer = 0 To byteArray.Length - 1
            If (i > FingerPrintCardInfo.byEmployeeNo.Length) Then
                Return FingerPrintCardInfo
            End If
            FingerPrintCardInfo.byEmployeeNo(i) = byteArray(i)
        Next

        ' A template over 768 bytes, which is the size of byFingerData, returns the record with no
        ' template bytes copied.
        If templateData.Count > 768 Then
            Return FingerPrintCardInfo
        End If
        For i As Integer = 0 To templateData.Count - 1
            FingerPrintCardInfo.byFingerData(i) = templateData(i)
        Next

        Return FingerPrintCardInfo
    End Function
    ''' <summary>
    ''' Opens a set session for iItemCount records and sends the first one; later records are sent
    ''' from the callback. The condition carries card number "1", fingerprint ID 1 and an empty
    ''' employee number.
    ''' </summary>
    Public Sub SendFinger()
        '发送卡信息
        Dim struCardInfo As New CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_COND_V50
        struCardInfo.byCardNo = New Byte(31) {}
        struCardInfo.byEmployeeNo = New Byte(31) {}
        struCardInfo.byEnableCardReader = New Byte(511) {}
        struCardInfo.dwSize = CType(Marshal.SizeOf(struCardInfo), UInt32)
        ' When called from getPerson this is 1, so each session announces a single record.
        struCardInfo.dwFingerPrintNum = CType(iItemCount, UInt32)
        struCardInfo.byCallbackMode = 0

        m_iSendIndex = 0


        Dim dwSize As Int32 = Marshal.SizeOf(struCardInfo)
        Dim ptrCardInfo As IntPtr = Marshal.AllocHGlobal(dwSize) 'intptr指向一块类型，可自动申请和删除内存

        ' Encoding an empty string yields no bytes, so byEmployeeNo stays all zeros.
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes("")
        For i As Integer = 0 To byteArray.Length - 1
            struCardInfo.byEmployeeNo(i) = byteArray(i)
        Next

        ' The string "1" converts implicitly to the byte 1.
        struCardInfo.byFingerPrintID = "1"
        byteArray = System.Text.Encoding.UTF8.GetBytes("1")
        For i As Integer = 0 To byteArray.Length - 1
            struCardInfo.byCardNo(i) = byteArray(i)

        Next

        ' Sets element 0 of the shared reader and leader arrays; since AddFinger's records hold
        ' the same arrays, the record SendFirstCard marshals next carries these values too.
        m_struFingerPrintOne.byEnableCardReader(0) = 1
        m_struFingerPrintOne.byLeaderFP(0) = 1
        struCardInfo.byEnableCardReader = m_struFingerPrintOne.byEnableCardReader
        Marshal.StructureToPtr(struCardInfo, ptrCardInfo, False) 'pt...填充值
        ' Ends the previous row's session before its handle and delegate are overwritten.
        If m_lSetFingerPrintCfgHandle <> -1 Then
            CHCNetSDK.NET_DVR_StopRemoteConfig(m_lSetFingerPrintCfgHandle)
        End If
        ' The delegate is stored in a field, not a local, so it stays referenced while native code
        ' may still call it.
        g_fSetFingerPrintCallback = New CHCNetSDK.RemoteConfigCallback(AddressOf ProcessSetFingerPrintCfgCallbackData)

        ' Me.Handle is passed as user data and comes back as pUserData, where a SUCCESS status
        ' posts message 1001 to this form's window. A failed start leaves the handle -1, and
        ' SendFirstCard then returns False without sending.
        m_lSetFingerPrintCfgHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lUserID, CHCNetSDK.NET_DVR_SET_FINGERPRINT_CFG_V50, ptrCardInfo, dwSize, g_fSetFingerPrintCallback, Me.Handle)
        SendFirstCard()
        ' Freed after the start call and the first send; nothing in the callback path reads this
        ' buffer.
        Marshal.FreeHGlobal(ptrCardInfo)

    End Sub


    ''' <summary>
    ''' Marshals slot 0 of m_struRecordCardCfg into a temporary buffer and sends it on the open
    ''' session; returns False when no session is open or the send fails, logging the failure, and
    ''' frees the buffer on both paths.
    ''' </summary>
    Private Function SendFirstCard() As Boolean
        Dim dwSize As UInt32
        Dim ptrCardInfo As IntPtr

        If m_lSetFingerPrintCfgHandle = -1 Then
            Return False
        End If

        m_iSendIndex = 0
        Dim maxIndex As Integer = 0
        Integer.TryParse("1", maxIndex)
        If maxIndex < 1 Then
            Return False
        End If

        dwSize = CType(Marshal.SizeOf(m_struRecordCardCfg(m_iSendIndex)), UInt32)
        ptrCardInfo = Marshal.AllocHGlobal(CType(dwSize, Integer))
        Marshal.StructureToPtr(m_struRecordCardCfg(m_iSendIndex), ptrCardInfo, False)

        If CHCNetSDK.NET_DVR_SendRemoteConfig(m_lSetFingerPrintCfgHandle, CHCNetSDK.ENUM_ACS_SEND_DATA, ptrCardInfo, dwSize) = False Then
            Main.WriteText_To_Listbox(IP + "-->C_sendFinger|SendFirstCard:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "-" + "FAIL")
            Marshal.FreeHGlobal(ptrCardInfo)
            Return False
        End If
        Marshal.FreeHGlobal(ptrCardInfo)
        Return True
    End Function
    ''' <summary>
    ''' Advances m_iSendIndex and sends that slot, called from each callback. It returns True once
    ''' the index reaches iItemCount, e.g. index 0 becomes 1 with iItemCount 1; since getPerson
    ''' resets iItemCount to 0 after SendFinger returns, callbacks arriving later also stop here.
    ''' </summary>
    Private Function SendNextFingerPrint() As Boolean
        Dim dwSize As UInt32
        Dim ptrCardInfo As IntPtr

        If m_lSetFingerPrintCfgHandle = -1 Then
            Return False
        End If

        m_iSendIndex += 1
        Dim maxIndex As Integer

        maxIndex = iItemCount
        ' True here means nothing is left to send; only a failed send returns False once a session
        ' exists.
        If m_iSendIndex >= maxIndex Then
            Return True
        End If
        dwSize = CType(Marshal.SizeOf(m_struRecordCardCfg(m_iSendIndex)), UInt32)
        ptrCardInfo = Marshal.AllocHGlobal(CType(dwSize, Integer))
        Marshal.StructureToPtr(m_struRecordCardCfg(m_iSendIndex), ptrCardInfo, False)

        If CHCNetSDK.NET_DVR_SendRemoteConfig(m_lSetFingerPrintCfgHandle, CHCNetSDK.ENUM_ACS_SEND_DATA, ptrCardInfo, dwSize) = False Then
            Main.WriteText_To_Listbox(IP + "-->C_sendFinger|SendNextFingerPrint:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "-" + "FAIL")
            Marshal.FreeHGlobal(ptrCardInfo)
            Return False
        End If
        Marshal.FreeHGlobal(ptrCardInfo)
        Return True
    End Function

    ''' <summary>
    ''' Session callback. Status callbacks carry a 32-bit status at lpBuffer: PROCESSING and FAILED
    ''' move on to the next record, SUCCESS posts 1001 to the window handle given at start, and the
    ''' rest are only logged. Data callbacks carry a NET_DVR_FINGER_PRINT_STATUS_V50 for one record.
    ''' </summary>
    Private Sub ProcessSetFingerPrintCfgCallbackData(ByVal dwType As UInt32, ByVal lpBuffer As IntPtr, ByVal dwBufLen As UInt32, ByVal pUserData As IntPtr)
        If (dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_STATUS) Then
            Dim dwStatus As UInt32
            dwStatus = CType(Marshal.ReadInt32(lpBuffer), UInt32)
            If dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_PROCESSING Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_STATUS:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "PROCESSING : " & dwStatus)
                SendNextFingerPrint()
            ElseIf dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_STATUS:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "FAIL : " & dwStatus)
                SendNextFingerPrint()
            ElseIf dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_STATUS:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "SUCCESS : " & dwStatus)
                CHCNetSDK.PostMessage(pUserData, 1001, 0, 0)
            ElseIf dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_EXCEPTION Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_STATUS:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "EXCEPTION : " & dwStatus)
            Else
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_STATUS:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "SUCCESS : " & dwStatus)
            End If
        ElseIf (dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_DATA) Then
            Dim lpCardRecordCfg As CHCNetSDK.NET_DVR_FINGER_PRINT_STATUS_V50
            lpCardRecordCfg = New CHCNetSDK.NET_DVR_FINGER_PRINT_STATUS_V50()
            lpCardRecordCfg = CType(Marshal.PtrToStructure(lpBuffer, GetType(CHCNetSDK.NET_DVR_FINGER_PRINT_STATUS_V50)), CHCNetSDK.NET_DVR_FINGER_PRINT_STATUS_V50)
            Dim blResult As Boolean = False
            ' With byRecvStatus 0, each reader's status is checked in turn: 1 sets blResult, 8 is
            ' passed over, any other value clears it and logs FAIL, so the last reader whose
            ' status is not 8 decides; statuses 1 then 3 leave blResult False.
            If 0 = lpCardRecordCfg.byRecvStatus Then
                For i As Integer = 0 To lpCardRecordCfg.byCardReaderRecvStatus.Length - 1
                    If 1 = lpCardRecordCfg.byCardReaderRecvStatus(i) Then
                        blResult = True
                        Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_DATA:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "SUCCESS : " & lpCardRecordCfg.byRecvStatus)
                    ElseIf 8 = lpCardRecordCfg.byCardReaderRecvStatus(i) Then
                    Else
                        blResult = False
                        Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_DATA:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "FAIL : " & lpCardRecordCfg.byRecvStatus)
                    End If
                Next
            Else
                blResult = False
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_DATA:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "FAIL : " & lpCardRecordCfg.byRecvStatus)
            End If
            If blResult = False Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessSetFingerPrintCfgCallbackData CALLBACK_TYPE_DATA:" + Format(Now(), "dd-MMM-yyy HH:mm:ss ") + "-" + "FAIL : " & lpCardRecordCfg.byRecvStatus)
            End If
            ' The next record is sent whatever this record's result was.
            SendNextFingerPrint()
        End If
    End Sub
    ''' <summary>
    ''' Deletes fingerprints card by card for each row of dtZFP_Person; rows whose PersonCardID
    ''' reads as empty are skipped, and each DeleteFinger call ends the previous card's session when
    ''' it starts its own.
    ''' </summary>
    Public Sub DeleteFingerAll()
        For Each Row As DataRow In dtZFP_Person.Rows
            If Row("PersonCardID") & "" <> "" Then
                DeleteFinger(Row("PersonCardID") & "")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Kept in a field so the delete callback delegate stays referenced while native code may call
    ''' it.
    ''' </summary>
    Private g_fDelFingerPrintCallback As CHCNetSDK.RemoteConfigCallback = Nothing
    ''' <summary>
    ''' Handle of the open delete session, -1 when none.
    ''' </summary>
    Public m_lDelFingerPrintCfHandle As Int32 = -1
    Public m_struDelFingerPrint As New CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_CTRL_BYCARD_V50
    ''' <summary>
    ''' Starts a delete session for one card: the condition carries the card number, the shared
    ''' reader array and a fresh 10-byte fingerprint-ID array, and no records are sent afterwards;
    ''' results arrive in ProcessDelFingerPrintCallback.
    ''' </summary>
    Public Sub DeleteFinger(PersonCard As String)
        m_struDelFingerPrint.struByCard.byFingerPrintID = New Byte(9) {}
        ' Ends the previous card's session before its handle and delegate are overwritten.
        If m_lDelFingerPrintCfHandle <> -1 Then
            CHCNetSDK.NET_DVR_StopRemoteConfig(m_lDelFingerPrintCfHandle)
        End If
        g_fDelFingerPrintCallback = New CHCNetSDK.RemoteConfigCallback(AddressOf ProcessDelFingerPrintCallback)
        Dim struCardInfo As CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_CTRL_BYCARD_V50

        struCardInfo = New CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_CTRL_BYCARD_V50
        struCardInfo.byMode = 0 'mode选择为0，删除单个卡删除指定指纹，mode选择为1，删除单个卡下的所有指纹
        struCardInfo.struByCard.byCardNo = New Byte(31) {}
        struCardInfo.struByCard.byEmployeeNo = New Byte(31) {}


        '发送整个结构体使用变长的数组可以用以下方式实现
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PersonCard)
        For i As Integer = 0 To byteArray.Length - 1
            ' Card numbers longer than 32 UTF-8 bytes are cut to their first 32 bytes; shorter
            ' ones stay zero-padded.
            If (i >= struCardInfo.struByCard.byCardNo.Length) Then

                Exit For
            End If
            struCardInfo.struByCard.byCardNo(i) = byteArray(i)
        Next

        m_struFingerPrintOne.byEnableCardReader(0) = 1
        m_struFingerPrintOne.byLeaderFP(0) = 1
        Try
            For i As Integer = 0 To 10
                m_struDelFingerPrint.struByCard.byFingerPrintID(i) = 1
            Next
        Catch ex As Exception

        End Try

        ' The same array object as m_struFingerPrintOne's, with element 0 set to 1 just above.
        struCardInfo.struByCard.byEnableCardReader = m_struFingerPrintOne.byEnableCardReader
        struCardInfo.struByCard.byFingerPrintID = m_struDelFingerPrint.struByCard.byFingerPrintID


        '发送整个结构体使用变长的数组可以用以下方式实现
        byteArray = System.Text.Encoding.UTF8.GetBytes("")
        For i As Integer = 0 To byteArray.Length - 1
            If (i >= struCardInfo.struByCard.byEmployeeNo.Length) Then

                Exit For
            End If
            struCardInfo.struByCard.byEmployeeNo(i) = byteArray(i)
        Next
        struCardInfo.dwSize = CType(Marshal.SizeOf(struCardInfo), UInt32)

        Dim dwSize1 As Int32 = Marshal.SizeOf(struCardInfo)
        Dim ptrCardInfo1 As IntPtr = Marshal.AllocHGlobal(dwSize1) 'intptr指向一块类型，可自动申请和删除内存

        Marshal.StructureToPtr(struCardInfo, ptrCardInfo1, False) 'pt...填充值

        m_lDelFingerPrintCfHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lUserID, CHCNetSDK.NET_DVR_DEL_FINGERPRINT_CFG_V50, ptrCardInfo1, dwSize1, g_fDelFingerPrintCallback, Me.Handle)
        ' Freed as soon as the start call returns; nothing in this class touches it afterwards.
        Marshal.FreeHGlobal(ptrCardInfo1)


    End Sub
    ''' <summary>
    ''' Data callbacks: byStatus 1 and 3 log SUCC, 2 logs FAIL, other values log nothing. Status
    ''' callbacks: SUCCESS and FAILED are logged and any other status is ignored. Nothing is sent
    ''' back to the device from here.
    ''' </summary>
    Private Sub ProcessDelFingerPrintCallback(dwType As UInteger, lpBuffer As IntPtr, dwBufLen As UInteger, pUserData As IntPtr)
        If (dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_DATA) Then
            Dim struCfg As CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_STATUS_V50
            struCfg = New CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_STATUS_V50()
            struCfg = CType(Marshal.PtrToStructure(lpBuffer, GetType(CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_STATUS_V50)), CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_STATUS_V50)
            If (struCfg.byStatus = 1) Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessDelFingerPrintCallback:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "-" & "SUCC")
            ElseIf (struCfg.byStatus = 2) Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessDelFingerPrintCallback:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "-" & "FAIL")
            ElseIf (struCfg.byStatus = 3) Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessDelFingerPrintCallback:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "-" + "SUCC")
            End If
        ElseIf (dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_STATUS) Then
            Dim dwStatus As UInt32 = 0
            dwStatus = CType(Marshal.ReadInt32(lpBuffer), UInt32)
            If dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessDelFingerPrintCallback:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "-" + "SUCC")
            ElseIf dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED Then
                Main.WriteText_To_Listbox(IP + "-->C_sendFinger|ProcessDelFingerPrintCallback:" + Format(Now(), "dd-MMM-yyy HH:mm ") + "-" + "FAIL")
            End If
        End If
    End Sub
    Private Sub C_sendFinger_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class
