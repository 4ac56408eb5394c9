' Fetches one fingerprint template for a card from a device over the SDK's remote-config channel
' and stores it in the ZFP_BioTemplate table, unless a row for that card and template number
' already exists. get_Finger marshals the condition and starts the session, naming
' ProcessGetFingerPrintCfgCallbackData as the callback. The callback hands each returned record to
' SaveFinger and logs the status that ends the session.
Imports System.Runtime.InteropServices
Public Class C_getFinger
    Inherits Form
    Private Const iMaxCardNum As Integer = 1000
    Public m_lUserID As Integer = -1
    ''' <summary>
    ''' Supplies the card-reader flag array that is placed into each condition; get_Finger sets
    ''' reader index 0 on it every time.
    ''' </summary>
    Private m_struFingerPrintOne As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50 = New CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50()
    Private m_struRecordCardCfg(iMaxCardNum - 1) As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50
    Public g_fGetFingerPrintCallback As CHCNetSDK.RemoteConfigCallback = Nothing
    Dim m_lGetFingerPrintCfgHandle As Integer = -1
    Dim Main As Mainserver
    Public MachID As Double
    Public IP As String

    Public Sub New(xMain As Mainserver)
        Main = xMain
        m_struFingerPrintOne.Init()
    End Sub
    Public Sub get_Finger(PersonCode As String, PersonCard As String, FingerPrintID As String)
        '''FingerPrintID must be String!!
        Dim struCond As CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_COND_V50 = New CHCNetSDK.NET_DVR_FINGER_PRINT_INFO_COND_V50()
        struCond.byCardNo = New Byte(31) {}
        struCond.byEmployeeNo = New Byte(31) {}
        ' The size is taken from the marshaled layout, which the SDK uses to recognise the
        ' structure.
        struCond.dwSize = Marshal.SizeOf(struCond)
        struCond.dwFingerPrintNum = 0
        struCond.byFingerPrintID = FingerPrintID
        struCond.byCardNo = New Byte(31) {}
        Call StrToByteArray(struCond.byCardNo, PersonCard)
        m_struFingerPrintOne.byEnableCardReader(0) = 1
        ' This copies only the array reference, and StructureToPtr below marshals its contents, so
        ' reader 0 is enabled in the request.
        struCond.byEnableCardReader = m_struFingerPrintOne.byEnableCardReader

        Dim dwSize As Integer = Marshal.SizeOf(struCond)
        Dim ptrStruCond As IntPtr = Marshal.AllocHGlobal(dwSize)
        ' False is passed because the memory was just allocated and holds no old structure to
        ' release.
        Marshal.StructureToPtr(struCond, ptrStruCond, False)

        ' The delegate is made once and kept in a field so it is not garbage-collected while the
        ' SDK can still call it, also for a session started by an earlier call.
        If g_fGetFingerPrintCallback Is Nothing Then g_fGetFingerPrintCallback = New CHCNetSDK.RemoteConfigCallback(AddressOf ProcessGetFingerPrintCfgCallbackData)
        ' The window handle goes in as user data. The returned handle is stored but not checked
        ' here.
        m_lGetFingerPrintCfgHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lUserID, CHCNetSDK.NET_DVR_GET_FINGERPRINT_CFG_V50, ptrStruCond, dwSize, g_fGetFingerPrintCallback, Me.Handle)

        ' The condition memory is released right after the start call returns.
        Marshal.FreeHGlobal(ptrStruCond)
    End Sub
    Public Sub StrToByteArray(ByRef destination As Byte(), ByVal data As String)
        If data <> "" Then
            Dim tempData As Byte() = System.Text.Encoding.Default.GetBytes(data)
            If tempData.Length > destination.Length Then
                Main.WriteText_To_Listbox(IP & "-->C_getFace|StrToByteArray:" & Format(Now(), "dd-MMM-yyy HH:mm ") & " The length of string data is exceeding")
                Return
            Else
                For index As Integer = 0 To tempData.Length - 1 Step 1
                    destination(index) = tempData(index)
                Next
            End If
        End If
    End Sub
    Private Sub ProcessGetFingerPrintCfgCallbackData(ByVal dwType As UInteger, ByVal lpBuffer As IntPtr, ByVal dwBufLen As UInteger, pUserData As IntPtr)
        If dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_DATA Then
            Dim struFingerPrintCfg As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50 = New CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50()
            ' lpBuffer belongs to the SDK, so the record is copied into a managed structure before
            ' use.
            struFingerPrintCfg = CType(Marshal.PtrToStructure(lpBuffer, GetType(CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50)), CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50)
            Dim bIsSetCardReader As Boolean = False
            'Check whether the set card reader has fingerprint
            Dim i As Integer = 0
            While i < struFingerPrintCfg.byEnableCardReader.Length
                If 1 = struFingerPrintCfg.byEnableCardReader(i) Then
                    bIsSetCardReader = True
                End If
                i += 1
            End While
            If bIsSetCardReader = False Then
            End If

            bIsSetCardReader = False
            i = 0
            While i < struFingerPrintCfg.byLeaderFP.Length
                If 1 = struFingerPrintCfg.byLeaderFP(i) Then
                    bIsSetCardReader = True
                End If
                i += 1
            End While
            If bIsSetCardReader = False Then
            End If
            ' A record with dwSize 0 carries nothing to save and is skipped.
            If struFingerPrintCfg.dwSize = 0 Then
                Return
            End If
            ' Each data record reaches the database through SaveFinger; the False argument fills
            ' its bAdd parameter.
            Call SaveFinger(struFingerPrintCfg, False)
        ElseIf dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_STATUS Then

            Dim dwStatus As UInteger = 0
            ' The status is the first 4-byte word of the buffer. Statuses other than success and
            ' failure are ignored.
            dwStatus = Marshal.ReadInt32(lpBuffer)
            If dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS Then
                Main.WriteText_To_Listbox(IP & "-->C_getFinger|ProcessGetFingerPrintCfgCallbackData:" & Format(Now(), "dd-MMM-yyy HH:mm ") & "NET_DVR_GET_FINGERPRINT_CFG_V50 Get finish")
            ElseIf dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED Then
                Main.WriteText_To_Listbox(IP & "-->C_getFinger|ProcessGetFingerPrintCfgCallbackData:" & Format(Now(), "dd-MMM-yyy HH:mm ") & "NET_DVR_GET_FINGERPRINT_CFG_V50 Get FAIL")
            End If
        End If
    End Sub
    Private Sub SaveFinger(struCardInfo As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50, Optional bAdd As Boolean = True)
        Dim struFingerPrintAdd As CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50 = New CHCNetSDK.NET_DVR_FINGER_PRINT_CFG_V50()
        Dim iIndexCard As Integer = -1
        Dim indexFingerprint As Integer = 1

        ' Card and employee numbers are decoded as UTF-8 with trailing null padding trimmed, so
        ' the stored card number has no padding bytes.
        Dim szCardNo As String = System.Text.Encoding.UTF8.GetString(struCardInfo.byCardNo)
        szCardNo = szCardNo.TrimEnd(New Char() {Chr(0)})
        Dim szEmployeeNo As String = System.Text.Encoding.UTF8.GetString(struCardInfo.byEmployeeNo)
        szEmployeeNo = szEmployeeNo.TrimEnd(New Char() {Chr(0)})
        Dim ExecuteDB As connExecute = New connExecute(0)
        Dim rowCount As Integer = 0
        ExecuteDB.Open()
        ' Single quotes in the card number are doubled for the SQL literal, so a card O'Neil is
        ' matched as 'O''Neil'. The template number is compared as text.
        rowCount = ExecuteDB.ExecuteScalar("select  count(PersonCardID) as C  from ZFP_BioTemplate with(nolock) Where PersonCardID= " & "'" & szCardNo.Replace("'", "''") & "' " &
                                       " and TemplateNo =" & "" & "'" & struCardInfo.byFingerPrintID & "'" & "  ", Nothing)
        ExecuteDB.SqlParameterClear()
        ' An existing row for this card and template number is kept unchanged, so repeating a
        ' fetch adds no duplicates.
        If rowCount > 0 Then
        Else
            Try

                ' New rows are stored with BioType 1. The three values below are added in the same
                ' order as the ? placeholders.
                ExecuteDB.sqlStr = "insert into ZFP_BioTemplate (PersonCardID,TemplateNo,Template,BioType" & " )  " &
                    " Values(?,?,?,1)"
                ExecuteDB.cmdTxt()
                ExecuteDB.sqlParameter_Value("@p1", "NV", szCardNo & "")
                ExecuteDB.sqlParameter_Value("@p2", "NV", struCardInfo.byFingerPrintID)
                ExecuteDB.sqlParameter_Value("@p3", "VB", struCardInfo.byFingerData)
                ExecuteDB.cmdTxt()
                ' An insert that throws is swallowed, and the connection is still closed below.
                ExecuteDB.ExecuteNonQuery()
            Catch ex As Exception
            End Try
        End If
        ExecuteDB.Close()
    End Sub
End Class
