' Fetches the stored face data for one card from a device over the SDK's remote-config channel and
' saves it as a file named after the person. getFace records which person belongs to the card in
' the shared Mem_CardNo dictionary, marshals a condition structure and starts the session. The SDK
' then calls ProcessGetFaceParam for each returned record and for each status. That callback looks
' the person up again by the card number the device returns, writes the file under FilePath_Face,
' and posts window messages 1004 or 1003 to the handle given at start. A new getFace call stops
' this instance's previous session first.
Imports System.Runtime.InteropServices
Public Class C_getFace
    Public m_lServerID As Integer = 0
    Private m_lGetFaceParamCfgHandle As Integer = -1
    Private IndexOfListview As Integer = 0
    Private g_fGetFaceParamCallback As CHCNetSDK.RemoteConfigCallback = Nothing
    Dim Main As Mainserver
    Public MachID As Double
    Public IP As String
    Public FilePath_Face As String = ""

    ''' <summary>
    ''' Shared by all instances, so a callback from any device session can find the person for a
    ''' card number. Every access is locked because callbacks may arrive on other threads.
    ''' </summary>
    Private Shared Mem_CardNo As Dictionary(Of String, Temp_Person)
    ''' <summary>
    ''' Kept across calls and initialised once in the constructor; each getFace call overwrites the
    ''' fields it sends.
    ''' </summary>
    Dim struCond As CHCNetSDK.NET_DVR_FACE_PARAM_COND = New CHCNetSDK.NET_DVR_FACE_PARAM_COND
    Sub New(xMain As Mainserver)
        Main = xMain
        struCond.Init()
    End Sub
    Public Function getFace(PersonCardID As String, CardProx As String,
               dr As DataRow)
        ' Created lazily on first use; this check is not locked.
        If Mem_CardNo Is Nothing Then Mem_CardNo = New Dictionary(Of String, Temp_Person)
        Try
            SyncLock Mem_CardNo
                ' Removing first keeps the Add below from throwing for a repeated card, so the
                ' newest PersonCardID wins.
                If Mem_CardNo.ContainsKey(CardProx) Then Mem_CardNo.Remove(CardProx)
            End SyncLock
        Catch ex As Exception
        End Try
        ' Only one face session per instance is kept open; a still-running earlier one is stopped
        ' before its handle is overwritten.
        If (m_lGetFaceParamCfgHandle <> -1) Then
            CHCNetSDK.NET_DVR_StopRemoteConfig(m_lGetFaceParamCfgHandle)
        End If
        struCond.dwSize = Marshal.SizeOf(struCond)
        struCond.dwFaceNum = IndexOfListview
        struCond.byFaceID = 1
        ' A fresh zeroed array null-pads a shorter card number, so "12345" fills bytes 0 to 4 and
        ' the other 27 stay 0.
        struCond.byCardNo = New Byte(31) {}
        StrToByteArray(struCond.byCardNo, CardProx)
        Try
            SyncLock Mem_CardNo
                ' Appending "" turns a Nothing PersonCardID into an empty string, which the
                ' callback then treats as "no person" and replaces with the card number.
                Mem_CardNo.Add(CardProx, New Temp_Person With {.PersonCardID = PersonCardID & ""})
            End SyncLock
        Catch ex As Exception
        End Try
        struCond.byEnableCardReader(0) = 1  'Card reader index, which starts from 1
        Dim dwSize As Integer = Marshal.SizeOf(struCond)
        Dim ptrStruCond As IntPtr = Marshal.AllocHGlobal(dwSize)
        Marshal.StructureToPtr(struCond, ptrStruCond, True)

        ' The delegate is stored in a field so it stays reachable while the SDK can still call it.
        g_fGetFaceParamCallback = New CHCNetSDK.RemoteConfigCallback(AddressOf ProcessGetFaceParam)
        ' The window handle is passed as user data and comes back as pUserData, which the callback
        ' uses as the PostMessage target.
        m_lGetFaceParamCfgHandle = CHCNetSDK.NET_DVR_StartRemoteConfig(m_lServerID, CHCNetSDK.NET_DVR_GET_FACE_PARAM_CFG, ptrStruCond, dwSize, g_fGetFaceParamCallback, Me.Handle)
        If m_lGetFaceParamCfgHandle = -1 Then
            Main.WriteText_To_Listbox(IP & "-->C_getFace|getFace:" & Format(Now(), "dd-MMM-yyy HH:mm ") & " NET_DVR_GET_FACE_PARAM_CFG failed=" & PersonCardID)
        Else
            Main.WriteText_To_Listbox(IP & "-->C_getFace|getFace:" & Format(Now(), "dd-MMM-yyy HH:mm ") & " NET_DVR_GET_FACE_PARAM_CFG success")
        End If
        ' The condition buffer is freed right after the start call, whether or not the session
        ' started.
        Marshal.FreeHGlobal(ptrStruCond)
    End Function
    ''' <summary>
    ''' Copies the system-default-encoding bytes of data into destination without adding a
    ''' terminator, so it relies on destination already being zeroed. An empty string, or one longer
    ''' than destination (33 single-byte characters into 32), leaves destination unchanged; the
    ''' overlong case is also logged.
    ''' </summary>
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
    Private Sub ProcessGetFaceParam(ByVal dwType As UInteger, ByVal lpBuffer As IntPtr, ByVal dwBufLen As UInteger, pUserData As IntPtr)
        If dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_DATA Then
            Dim struFaceParamCfg As CHCNetSDK.NET_DVR_FACE_PARAM_CFG = New CHCNetSDK.NET_DVR_FACE_PARAM_CFG()
            struFaceParamCfg = CType(Marshal.PtrToStructure(lpBuffer, GetType(CHCNetSDK.NET_DVR_FACE_PARAM_CFG)), CHCNetSDK.NET_DVR_FACE_PARAM_CFG)
            Dim bIsSetCardReader As Boolean = False
            'Check whether the set card reader has face information
            Dim i As Integer = 0
            ' i is the zero-based reader index, so a flag at position 0 is logged as CardReader0.
            While i < struFaceParamCfg.byEnableCardReader.Length
                If 1 = struFaceParamCfg.byEnableCardReader(i) Then
                    bIsSetCardReader = True
                    Main.WriteText_To_Listbox(IP & "-->C_getFace|ProcessGetFaceParam:" & Format(Now(), "dd-MMM-yyy HH:mm ") & " GetFaceParam CardNo:" & ByteArrayToStr(struFaceParamCfg.byCardNo) + "=CardReader" + i.ToString())
                End If
                i = i + 1
            End While
            If bIsSetCardReader = False Then
                Main.WriteText_To_Listbox(IP & "-->C_getFace|ProcessGetFaceParam:" & Format(Now(), "dd-MMM-yyy HH:mm ") & "GetFaceParam Failed:" & ByteArrayToStr(struFaceParamCfg.byCardNo))
            End If
            Dim fileExt As String = "dat"
            ' A data type of 1 saves the face as .jpg; any other value saves it as .dat.
            If 1 = struFaceParamCfg.byFaceDataType Then
                fileExt = "jpg"
            End If
            Dim sFaceFileName As String = Nothing
            'byCardNo to filename
            Dim sCardNo As String = ByteArrayToStr(struFaceParamCfg.byCardNo)
            Dim PersonID As String = ""
            Try
                SyncLock Mem_CardNo
                    ' A card that is missing from the dictionary throws here, and the Catch leaves
                    ' PersonID empty.
                    PersonID = Mem_CardNo.Item(sCardNo).PersonCardID
                End SyncLock
            Catch ex As Exception
                PersonID = ""
            End Try
            If PersonID = "" Then PersonID = sCardNo
            ' Val keeps only the leading number, so PersonID "00123" with a JPEG gives
            ' "<FilePath_Face>\123.jpg".
            sFaceFileName = FilePath_Face & "\" & Val(PersonID) & "." & fileExt
            StrToByteArray(struFaceParamCfg.byRes, sFaceFileName)
            ' With no face bytes, no file is written and no 1004 message is posted.
            If struFaceParamCfg.dwFaceLen = 0 Then
                Return
            End If
            Try

                ' FileMode.Create overwrites any earlier file for the same person.
                Using fs As New IO.FileStream(sFaceFileName, IO.FileMode.Create)
                    Dim faceLen As Integer = CInt(struFaceParamCfg.dwFaceLen)
                    Dim faceData(faceLen - 1) As Byte
                    Marshal.Copy(struFaceParamCfg.pFaceBuffer, faceData, 0, faceLen)
                    fs.Write(faceData, 0, faceLen)
                End Using
            Catch ex As Exception
                Main.WriteError_To_Listbox(IP & "-->C_getFace|ProcessGetFaceParam:" & Format(Now(), "dd-MMM-yyy HH:mm ") & " Error")
            End Try

            Dim structLen As Integer = CInt(struFaceParamCfg.dwSize)
            ' lpBuffer belongs to the SDK callback, so the record is copied into newly allocated
            ' memory whose pointer travels as the wParam of message 1004.
            Dim ptrFaceParam As IntPtr = Marshal.AllocHGlobal(structLen)
            Marshal.StructureToPtr(struFaceParamCfg, ptrFaceParam, True)
            CHCNetSDK.PostMessage(pUserData, 1004, ptrFaceParam, 0)
        ElseIf dwType = CHCNetSDK.NET_SDK_CALLBACK_TYPE_STATUS Then
            Dim dwStatus As Integer = Marshal.ReadInt32(lpBuffer)
            If (dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_SUCCESS) Then
                CHCNetSDK.PostMessage(pUserData, 1003, 0, 0)
            ElseIf (dwStatus = CHCNetSDK.NET_SDK_CALLBACK_STATUS_FAILED) Then
                Dim dwErrorCode As Integer = 0
                ' A failure status may carry an error code in the second 4-byte word; if the
                ' buffer is not 8 bytes long, 0 is logged instead.
                If dwBufLen = 8 Then
                    dwErrorCode = Marshal.ReadInt32(lpBuffer + 4)
                End If
                Main.WriteText_To_Listbox(IP & "-->C_getFace|ProcessGetFaceParam:" & Format(Now(), "dd-MMM-yyy HH:mm ") & "GetFace STATUS_FAILED, Error code" & dwErrorCode.ToString())
            End If
        End If
    End Sub
    Public Shared Function ByteArrayToStr(ByRef Source As Byte()) As String
        ' Decodes with the system default encoding and drops every null character, including
        ' embedded ones. Bytes "123" followed by zeros give "123"; an array of only zeros returns
        ' Nothing.
        Dim sTmpStr As String = System.Text.Encoding.Default.GetString(Source)
        Dim sRet As String = Nothing
        Dim i As Integer = 0

        While i < sTmpStr.Length

            If sTmpStr(i) <> vbNullChar Then
                sRet = sRet & sTmpStr(i)
            End If

            i = i + 1
        End While

        Return sRet

    End Function

    Private Sub C_getFace_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class
Public Class Temp_Person
    Public PersonCardID As String = ""
End Class
