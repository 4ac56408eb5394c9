' Sends face pictures for the people in dtZFP_Person to a device through a CHCNetSDK
' remote-configuration session. CheckPicture must run first. It drops rows whose picture is
' missing, empty or over 200 KB, then builds one NET_DVR_FACE_PARAM_CFG per remaining row into
' LpArr, with the picture path carried in byRes. SendFace opens the session with
' ProcessSetFaceParamCallback and the form's window handle, then sends entry 0. Each later entry
' is sent from the callback as the device reports on the previous one, using m_dwSendIndex as the
' shared position. Completion comes back as window message 1002, which DefWndProc turns into
' stopping the session.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices

Public Class C_SendFace
    Inherits Form
    ''' <summary>
    ''' Main is used here only for writing log lines to its list boxes.
    ''' </summary>
    Dim Main As Mainserver

    Public m_lServerID As Integer = 0 '' User ID 用户ID号  
    ''' <summary>
    ''' CheckPicture sets this to ENUM_ACS_INTELLIGENT_IDENTITY_DATA, and every
    ''' NET_DVR_SendRemoteConfig call passes it as the data type.
    ''' </summary>
    Private m_dwDataType As System.Int32 = 0      ''  NET_SDK_FACE_DATE_TYPE_

    Private IndexOfListview As Integer = 0

    ''' <summary>
    ''' Holds one prepared entry per kept row, in row order, so index i matches row i of
    ''' dtZFP_Person after AcceptChanges; SendFaceBinaryData reads it by m_dwSendIndex.
    ''' </summary>
    Private LpArr As New List(Of CHCNetSDK.NET_DVR_FACE_PARAM_CFG)

    ''' <summary>
    ''' -1 means no session is open; SendFace, SendFirstFace and SendNextFace all test for it.
    ''' </summary>
    Private m_lSetFaceParamCfgHandle As Integer = -1
    Private m_lGetFaceParamCfgHandle As System.Int32 = (-1)
    ''' <summary>
    ''' The delegate is held in a field so it stays referenced while native code can still call it
    ''' after SendFace returns.
    ''' </summary>
    Private g_fSetFaceParamCallback As CHCNetSDK.RemoteConfigCallback = Nothing
    Private g_fGetFaceParamCallback As CHCNetSDK.RemoteConfigCallback = Nothing

    ''' <summary>
    ''' Position in LpArr of the face being sent; SendFace sets it to 0 and SendNextFace advances
    ''' it.
    ''' </summary>
    Private m_dwSendIndex As Integer = 0
    Private m_lpNowSendFace As New CHCNetSDK.NET_DVR_FACE_PARAM_CFG

    Public dtZFP_Person As DataTable

    Public MachID As Double
    Public IP As String
    Public FilePath_Face As String = ""

    Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    Sub CheckPicture()
        Dim ARow As DataRow
        Dim CardNo As String = ""
        If dtZFP_Person Is Nothing = True Then Exit Sub

        For Each ARow In Me.dtZFP_Person.Rows
            ' Val turns the ID into a number, so "00123" gives "123.jpg" and a non-numeric ID
            ' gives "0.jpg".
            Dim FullPicturePath = Me.FilePath_Face & "\" & Val(ARow("PersonCardID") & "") & ".jpg"

            If System.IO.File.Exists(FullPicturePath) = False Then
                ' Rows marked deleted here are dropped by AcceptChanges after the loop, so the row
                ' count used by SendFace and SendNextFace then equals the number of entries built
                ' below.
                ARow.Delete()
                Continue For
            End If

            Dim fileSize As Long = My.Computer.FileSystem.GetFileInfo(FullPicturePath).Length
            If fileSize = 0 Then
                Me.Main.WriteError_To_Listbox(IP & "-->C_SendFace|CheckPicture:" & Format(Now, "dd-MMM-yyy HH:mm ") & ARow("PersonCardID") & " - The face picture is 0k,please input another picture!")
                ARow.Delete()
                Continue For
            ElseIf fileSize > 200 * 1024 Then
                Me.Main.WriteError_To_Listbox(IP & "-->C_SendFace|CheckPicture:" & Format(Now, "dd-MMM-yyy HH:mm ") & ARow("PersonCardID") & " - The face picture is larger than 200k,please input another picture!")
                ARow.Delete()
                Continue For
            Else
            End If
        Next
        Me.dtZFP_Person.AcceptChanges()

        Dim struFaceCfg As New CHCNetSDK.NET_DVR_FACE_PARAM_CFG
        struFaceCfg.Init()

        For Each ARow In Me.dtZFP_Person.Rows
            Dim FullPicturePath = Me.FilePath_Face & "\" & Val(ARow("PersonCardID") & "") & ".jpg"

            struFaceCfg.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(struFaceCfg)
            struFaceCfg.byFaceDataType = 1

            ' byCardNo and byRes get fresh zeroed arrays on each pass, so bytes from a longer card
            ' number or path in an earlier row are not left behind.
            struFaceCfg.byCardNo = New Byte((32) - 1) {}
            ' A non-empty CardProx takes precedence over PersonCardID as the card number.
            If (ARow("CardProx") & "") = "" Then
                CardNo = ARow("PersonCardID") & ""
            Else
                CardNo = ARow("CardProx") & ""
            End If
            ' CopyTo throws if the encoded card number is longer than the 32-byte field.
            Dim cardNoBytes() As Byte = Encoding.Default.GetBytes(CardNo)
            cardNoBytes.CopyTo(struFaceCfg.byCardNo, 0)

            GetCardReaderIndex(struFaceCfg.byEnableCardReader)

            struFaceCfg.byFaceID = Convert.ToByte("1")
            ' ReDim without Preserve keeps the length but zeroes the contents; SendFaceBinaryData
            ' later strips the null padding to recover the path.
            ReDim struFaceCfg.byRes(struFaceCfg.byRes.Length - 1)

            Dim pathBytes() As Byte = System.Text.Encoding.Default.GetBytes(FullPicturePath)
            pathBytes.CopyTo(struFaceCfg.byRes, 0)

            LpArr.Add(struFaceCfg)
        Next

        m_dwDataType = CHCNetSDK.ENUM_ACS_INTELLIGENT_IDENTITY_DATA
    End Sub

    ''' <summary>
    ''' Only the first element is set, marking card reader 1 as enabled.
    ''' </summary>
    Private Sub GetCardReaderIndex(ByRef CardReader() As Byte)
        CardReader(0) = 1
    End Sub

    ''' <summary>
    ''' Copies the encoded bytes of data to the start of destination and leaves the rest untouched;
    ''' an empty string does nothing, and a string that is too long is logged and nothing is copied.
    ''' </summary>
    Sub StrToByteArray(ByRef destination() As Byte, ByVal data As String)
        Dim tempStr() As Byte
        If data <> "" Then
            tempStr = System.Text.Encoding.Default.GetBytes(data)
            If (tempStr.Length > destination.Length) Then
                Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|StrToByteArray:" & Format(Now, "dd-MMM-yyy HH:mm ") + " The length of string data is exceeding")
            Else
                For i = 0 To tempStr.Length - 1 Step 1
                    destination(i) = tempStr(i)
                Next
            End If
        End If
    End Sub

    Sub SendFace()
        If dtZFP_Person Is Nothing = True Then Exit Sub

        ' Closes a session left open by an earlier run before a new one is started.
        If m_lSetFaceParamCfgHandle <> -1 Then
            CHCNetSDK.NET_DVR_StopRemoteConfig(m_lSetFaceParamCfgHandle)
        End If

        Dim tempCond As New CHCNetSDK.NET_DVR_FACE_PARAM_COND
        tempCond = New CHCNetSDK.NET_DVR_FACE_PARAM_COND()
        tempCond.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(tempCond)
        ' The face count is taken after CheckPicture's filtering, so it counts only rows that have
        ' a usable picture.
        tempCond.dwFaceNum = dtZFP_Person.Rows.Count


        Dim dwLen As Integer = tempCond.dwSize
        Dim lpInBuffer As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(dwLen)
        System.Runtime.InteropServices.Marshal.StructureToPtr(tempCond, lpInBuffer, True)

        g_fSetFaceParamCallback = New CHCNetSDK.RemoteConfigCallback(AddressOf ProcessSetFaceParamCallback)

        ' Handle is passed as the user data, so the callback receives it as pUserData and can post
        ' messages to this form.
        Me.m_lSetFaceParamCfgHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lServerID, CHCNetSDK.NET_DVR_SET_FACE_PARAM_CFG, lpInBuffer, dwLen, g_fSetFaceParamCallback, Handle)

        If (-1 = m_lSetFaceParamCfgHandle) Then
            Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|SendFace:" & Format(Now, "dd-MMM-yyy HH:mm ") + " NET_DVR_SET_FACE_PARAM_CFG failed")
        Else
            Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|SendFace:" & Format(Now, "dd-MMM-yyy HH:mm ") + " NET_DVR_SET_FACE_PARAM_CFG success")
        End If

        ' The condition buffer is freed right after the start call, whether the start succeeded or
        ' failed.
        System.Runtime.InteropServices.Marshal.FreeHGlobal(lpInBuffer)

        m_dwSendIndex = 0

        ' SendFirstFace returns False only when the handle is -1, that is, when the start failed.
        If (False = SendFirstFace()) Then
            CHCNetSDK.NET_DVR_StopRemoteConfig(Me.m_lSetFaceParamCfgHandle)
            Me.m_lSetFaceParamCfgHandle = -1
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Handles custom message numbers on the form's thread. The callback posts 1002; 1003 and 1004
    ''' are handled by their own methods.
    ''' </summary>
    Protected Overrides Sub DefWndProc(ByRef m As Message)
        Select Case m.Msg
            Case 1002
                OnMsgSetFaceParamCfgFinish()
            Case 1004
                OnMsgAddFaceParamCfgToList(m)
            Case 1003
                OnMsgGetFaceParamCfgFinish()
            Case Else
                MyBase.DefWndProc(m)
        End Select
    End Sub

    Private Sub OnMsgGetFaceParamCfgFinish()
        CHCNetSDK.NET_DVR_StopRemoteConfig(m_lGetFaceParamCfgHandle)
        m_lGetFaceParamCfgHandle = -1
        Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|OnMsgGetFaceParamCfgFinish:" & Format(Now, "dd-MMM-yyy HH:mm ") + " Get Finish")
    End Sub

    Private Sub OnMsgAddFaceParamCfgToList(ByRef m As Message)
        Dim tempIntPtr As IntPtr
        Dim tempBool As Boolean
        tempIntPtr = m.LParam
        ' An LParam of 0 selects NET_DVR_FACE_PARAM_CFG, and any other value selects
        ' NET_DVR_FAILED_FACE_INFO. In both cases WParam is an HGlobal pointer that is freed here
        ' after the copy.
        tempBool = tempIntPtr.ToInt32() = 0

        If (tempBool) Then
            tempIntPtr = m.WParam
            Dim ptrCfg As IntPtr = tempIntPtr
            Dim struCfg As New CHCNetSDK.NET_DVR_FACE_PARAM_CFG()

            struCfg = Marshal.PtrToStructure(ptrCfg, GetType(CHCNetSDK.NET_DVR_FACE_PARAM_CFG))
            Marshal.FreeHGlobal(ptrCfg)

            If (struCfg.dwSize = 0) Then
                Return
            End If
        Else
            tempIntPtr = m.WParam
            Dim ptrCfg As IntPtr = tempIntPtr
            Dim struCfg As New CHCNetSDK.NET_DVR_FAILED_FACE_INFO()

            struCfg = Marshal.PtrToStructure(ptrCfg, GetType(CHCNetSDK.NET_DVR_FAILED_FACE_INFO))
            Marshal.FreeHGlobal(ptrCfg)

            If (struCfg.dwSize = 0) Then
                Return
            End If
        End If
    End Sub

    Private Sub OnMsgSetFaceParamCfgFinish()
        ' A failed stop is only logged; the handle is reset to -1 anyway so a later SendFace does
        ' not try to stop it again.
        If (Not CHCNetSDK.NET_DVR_StopRemoteConfig(m_lSetFaceParamCfgHandle)) Then
            Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|OnMsgSetFaceParamCfgFinish:" & Format(Now, "dd-MMM-yyy HH:mm ") + " NET_DVR_StopRemoteConfig failed")
        End If

        Me.m_lSetFaceParamCfgHandle = -1
        Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|OnMsgSetFaceParamCfgFinish:" & Format(Now, "dd-MMM-yyy HH:mm ") + " NET_DVR_SET_FACE_PARAM_CFG Set finish")
    End Sub

    Private Function SendFirstFace() As Boolean
        If (Me.m_lSetFaceParamCfgHandle = -1) Then
            Return False
        End If

        m_dwSendIndex = 0

        Return SendFaceBinaryData()
    End Function

    ''' <summary>
    ''' Drives the send loop. PROCESSING, FAILED and every data report send the next entry, while
    ''' SUCCESS, EXCEPTION and any other status post 1002 so the session is closed through
    ''' DefWndProc.
    ''' </summary>
    Private Sub ProcessSetFaceParamCallback(ByVal dwType As UInt32, ByVal lpBuffer As IntPtr, ByVal dwBufLen As UInt32, ByVal pUserData As IntPtr)
        If (CHCNetSDK.NET_SDK_CALLBACK_TYPE_STATUS = dwType) Then
            ' For a status callback, the first Int32 of the buffer is the status code.
            Select Case (Marshal.ReadInt32(lpBuffer))
                Case CHCNetSDK.NET_SDK_CALLBACK_STATUS_PROCESSING
                    Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|ProcessSetFaceParamCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + " SetFaceParam PROCESSING")
                    SendNextFace()
                    Exit Select
                Case CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED
                    Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|ProcessSetFaceParamCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + " SetFaceParam Err:NET_SDK_CALLBACK_STATUS_FAILED")
                    SendNextFace()
                    Exit Select
                Case CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS
                    Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|ProcessSetFaceParamCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + " SetFaceParam SUCCESS")
                    CHCNetSDK.PostMessage(pUserData, 1002, 0, 0)
                    Exit Select
                Case CHCNetSDK.NET_SDK_CALLBACK_STATUS_EXCEPTION
                    Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|ProcessSetFaceParamCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + " SetFaceParam Exception")
                    CHCNetSDK.PostMessage(pUserData, 1002, 0, 0)
                    Exit Select
                Case Else
                    Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|ProcessSetFaceParamCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + " SetFaceParam SUCCESS")
                    CHCNetSDK.PostMessage(pUserData, 1002, 0, 0)
                    Exit Select
            End Select
        ElseIf (CHCNetSDK.NET_SDK_CALLBACK_TYPE_DATA = dwType) Then
            Dim struRemoteCfg As New CHCNetSDK.NET_DVR_FACE_PARAM_STATUS
            struRemoteCfg = Marshal.PtrToStructure(lpBuffer, GetType(CHCNetSDK.NET_DVR_FACE_PARAM_STATUS))

            Dim bRet As Boolean = False
            ' A face counts as received if any of the MAX_CARD_READER_NUM_512 readers reports 1;
            ' if none does, only reader 0's status is logged.
            For i = 0 To (CHCNetSDK.MAX_CARD_READER_NUM_512 - 1) Step 1
                If (1 = struRemoteCfg.byCardReaderRecvStatus(i)) Then
                    bRet = True
                    Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|ProcessSetFaceParamCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + "SetFaceParam PROCESSING,CardNo:" + ByteArrayToStr(struRemoteCfg.byCardNo))
                End If
            Next
            If (bRet = False) Then
                Me.Main.WriteText_To_Listbox(IP & "-->C_SendFace|ProcessSetFaceParamCallback:" & Format(Now, "dd-MMM-yyy HH:mm ") + "SetFaceParam Failed, CardReaderRecvStatus=" + struRemoteCfg.byCardReaderRecvStatus(0).ToString() + ",cardNo:" + ByteArrayToStr(struRemoteCfg.byCardNo))
            End If
            SendNextFace()
        End If
    End Sub

    ''' <summary>
    ''' Removes every null character, not just the trailing padding. It returns Nothing when no
    ''' character is kept.
    ''' </summary>
    Public Shared Function ByteArrayToStr(ByRef Source() As Byte) As String
        Dim temp As String = System.Text.Encoding.Default.GetString(Source)
        Dim Str As String = Nothing
        For i = 0 To temp.Length - 1
            If (temp(i) <> vbNullChar) Then
                Str = Str + temp(i)
            End If
        Next
        Return Str
    End Function

    ''' <summary>
    ''' Returns True when every row has been handled, without sending anything. For example, with 3
    ''' rows, the call after entry 2 raises the index to 3 and returns True. It returns False if the
    ''' session is closed or LpArr has no entry at the new index.
    ''' </summary>
    Private Function SendNextFace() As Boolean
        If (Me.m_lSetFaceParamCfgHandle = -1) Then
            Return False
        End If

        m_dwSendIndex += 1
        If (m_dwSendIndex < dtZFP_Person.Rows.Count) Then
            If (m_dwSendIndex < LpArr.Count) Then
                Return SendFaceBinaryData()
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Private Function SendFaceBinaryData() As Boolean
        ' m_lpNowSendFace is filled from LpArr here and given its length and buffer below.
        m_lpNowSendFace = LpArr(m_dwSendIndex)

        Dim FilePath As String = Encoding.Default.GetString(m_lpNowSendFace.byRes)

        Dim tempStr As String = Nothing
        For i = 0 To FilePath.Length - 1
            If (FilePath(i) <> vbNullChar) Then
                tempStr = tempStr + FilePath(i)
            End If
        Next
        FilePath = tempStr

        Try
            ' The whole file is read into a new HGlobal buffer, and dwFaceLen is set to the file
            ' length.
            Using fStream As New FileStream(FilePath, FileMode.Open)
                m_lpNowSendFace.dwFaceLen = fStream.Length
                Dim len As Integer = m_lpNowSendFace.dwFaceLen
                Dim fileData(len - 1) As Byte
                m_lpNowSendFace.pFaceBuffer = Marshal.AllocHGlobal(len)
                fStream.Read(fileData, 0, len)
                Marshal.Copy(fileData, 0, m_lpNowSendFace.pFaceBuffer, len)
                fStream.Close()
            End Using
        Catch ex As IOException
            ' After an IOException, execution still goes on to send the entry with whatever
            ' dwFaceLen and pFaceBuffer it holds.
            Me.Main.WriteError_To_Listbox(IP & "-->C_GetLog|SendFaceBinaryData:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        Dim tempIntSize As UInt32 = Marshal.SizeOf(m_lpNowSendFace)
        Dim tempDataDest As IntPtr = Marshal.AllocHGlobal(CInt(tempIntSize))
        Marshal.StructureToPtr(m_lpNowSendFace, tempDataDest, True)
        ' A failed send is only logged; the function still returns True, so the callers carry on.
        If Not CHCNetSDK.NET_DVR_SendRemoteConfig(m_lSetFaceParamCfgHandle, m_dwDataType, tempDataDest, tempIntSize) Then
            Me.Main.WriteText_To_Listbox(IP & "-->C_GetLog|SendFaceBinaryData:" & Format(Now, "dd-MMM-yyy HH:mm ") + "Send Fail,CardNo:" + ByteArrayToStr(m_lpNowSendFace.byCardNo))
        End If
        ' Both native buffers are freed after every send attempt, whatever its result.
        Marshal.FreeHGlobal(m_lpNowSendFace.pFaceBuffer)
        Marshal.FreeHGlobal(tempDataDest)
        Return True
    End Function
End Class
