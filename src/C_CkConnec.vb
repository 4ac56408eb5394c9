' Sends ISAPI-style requests to EHome-registered devices through the HCEHomeCMS SDK: a user search
' as a connection check, a manual time set, a reboot and a DeployInfo read. Each public method
' first calls ConfigMethod, which fills the shared struPTXML field with unmanaged URL, input and
' output blocks and copies it into a block returned through ptrCfg. The method then passes ptrCfg
' to the SDK, logs the outcome through Mainserver, and frees all four blocks on every path it
' returns by. Connect, Settime and, when the reply has text, Reboot also record the time in
' ZFM_Machine through Save_LastTime.
Imports System.Runtime.InteropServices

Public Class C_CkConnec
    ''' <summary>
    ''' Holds the pointers and sizes of the request being built; ConfigMethod writes it and the
    ''' calling method frees its three blocks after the SDK call.
    ''' </summary>
    Public struPTXML As HCEHomeCMS.NET_EHOME_PTXML_PARAM
    ''' <summary>
    ''' ConfigMethod replaces this 1024-byte array with one sized exactly to the encoded request
    ''' path.
    ''' </summary>
    Public m_szUrl(1023) As Byte
    Public Function Connect(ByVal dr As DataRow, Main As Mainserver) As Boolean
        Dim strRequestUrl As String = "/ISAPI/AccessControl/UserInfo/Search?format=json"
        ' Asks for at most two users; only whether the SDK call succeeds matters, and the reply is
        ' never read.
        Dim m_strInputXml As String = "{""UserInfoSearchCond"":{""searchID"":""1"",""searchResultPosition"":0,""maxResults"":2}}"

        Dim ptrCfg As System.IntPtr = System.IntPtr.Zero
        ' 1024 * 30 = 30720 bytes of output space for the search reply.
        Dim OutBufferLen As Integer = 1024 * 30
        ConfigMethod(ptrCfg, strRequestUrl, m_strInputXml, OutBufferLen)

        ' The terminal is addressed by the SDK login id of the connected device with this MachID.
        Dim Machine = (From m In C_MachineEHome.Mem2.Values Where m.MachID = dr("MachID") & "" Select m).FirstOrDefault()
        ' When no device in Mem2 has this MachID, OrElse skips the SDK call and the same failure
        ' path runs.
        If Machine Is Nothing OrElse (HCEHomeCMS.NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) = False) Then
            Main.WriteText_To_Listbox("Error Connect : " & HCEHomeCMS.NET_ECMS_GetLastError())
            ' FreeHGlobal ignores IntPtr.Zero, so this is harmless when ConfigMethod left
            ' pInBuffer null for an empty body.
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        End If

        ' Last_Time is set from the database server's clock, not from Now here.
        Save_LastTime(dr("MachID"))
        Main.WriteText_To_Listbox("CkConnect : " & dr("SN") & "" & " : Save_LastTime Success " & Now.ToString("dd-MM-yyyy HH:mm:ss"))

        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)

        Return True
    End Function
    Public Function Settime(Machine As C_MachineEHome, Main As Mainserver) As Boolean
        Dim strRequestUrl As String = "/ISAPI/System/time"
        Dim m_strInputXml As String

        ' The device gets the local clock as yyyy-MM-ddTHH:mm:ss, formatted with the culture in
        ' ModulClass.cien.
        Dim xdatenow As String = Now.ToString("yyyy-MM-ddTHH:mm:ss", ModulClass.cien)
        ' The timeZone value is a fixed string and does not follow the server's own zone.
        m_strInputXml = "<Time><timeMode>manual</timeMode><localTime>" & xdatenow & "</localTime><timeZone>CST-7:00:00</timeZone></Time>"

        Dim ptrCfg As System.IntPtr = System.IntPtr.Zero
        Dim OutBufferLen As Integer = 1024
        ConfigMethod(ptrCfg, strRequestUrl, m_strInputXml, OutBufferLen)

        ' A PUT writes the time; success depends only on the SDK return value.
        If (HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) = False) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Settime Error !!! : " & HCEHomeCMS.NET_ECMS_GetLastError())
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        End If

        Save_LastTime(Machine.MachID)
        Main.WriteText_To_Listbox("Settime : " & Machine.DeviceID_ & " : " & "Save_LastTime Success " & Now.ToString("dd-MM-yyyy HH:mm:ss"))

        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)
        Return True
    End Function
    Public Function Reboot(Machine As C_MachineEHome, Main As Mainserver) As Boolean
        Dim strRequestUrl As String = "/ISAPI/System/Reboot"
        Dim m_strInputXml As String = ""

        Dim ptrCfg As System.IntPtr = System.IntPtr.Zero
        Dim OutBufferLen As Integer = 1024
        ' An empty body makes ConfigMethod send a null input pointer with size 0.
        ConfigMethod(ptrCfg, strRequestUrl, m_strInputXml, OutBufferLen)

        If (HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) = False) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> Reboot Error !!! : " & HCEHomeCMS.NET_ECMS_GetLastError())
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        End If

        Dim strResponse As String = String.Empty
        Try
            ' struPTXML is the managed copy made before the call, so dwOutSize is still the
            ' allocated 1024. The whole buffer is read, and TrimEnd removes the zero fill that
            ' ConfigMethod wrote after the reply.
            strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize).TrimEnd(Chr(0))
        Catch localArgumentException As ArgumentException
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Return False
        End Try

        ' An all-zero buffer gives an empty string: the reboot is not logged or stamped, but the
        ' method still returns True because the SDK call succeeded.
        If (strResponse <> String.Empty) Then
            Save_LastTime(Machine.MachID)
            Main.WriteText_To_Listbox("Reboot : " & Machine.DeviceID_ & "  Success " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        End If

        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)

        Return True
    End Function
    Public Function DeployInfo(Machine As C_MachineEHome, Main As Mainserver) As Boolean
        Dim strRequestUrl As String = "/ISAPI/AccessControl/DeployInfo"
        Dim m_strInputXml As String = ""

        Dim ptrCfg As System.IntPtr = System.IntPtr.Zero
        Dim OutBufferLen As Integer = 1024
        ConfigMethod(ptrCfg, strRequestUrl, m_strInputXml, OutBufferLen)
        ' A GET reads DeployInfo; unlike the other methods, success here never updates Last_Time.
        If (HCEHomeCMS.NET_ECMS_GetPTXMLConfig(Machine.m_iUserID, ptrCfg) = False) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> Connect Fail (ErrorCode = " & HCEHomeCMS.NET_ECMS_GetLastError() & " ) " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        End If

        Dim strResponse As String = String.Empty
        Try
            strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize).TrimEnd(Chr(0))
        Catch localArgumentException As ArgumentException
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Return False
        End Try
        If (strResponse <> String.Empty) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & " --> Connect : " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        End If

        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)
        Return True
    End Function
    ''' <summary>
    ''' Builds the request block the SDK calls expect. The URL is encoded with Encoding.Default, the
    ''' body with UTF-8, and the output buffer is allocated and zero-filled. The struct is then
    ''' copied into new unmanaged memory handed back through ptrCfg, and the caller must free that
    ''' block and the three blocks in struPTXML.
    ''' </summary>
    Sub ConfigMethod(ByRef ptrCfg As System.IntPtr, ByVal strTemp As String, ByVal m_strInputXml As String, ByVal OutBufferLen As Integer)
        Dim m_szStatusBuf(strTemp.Length - 1) As Byte
        m_szUrl = System.Text.Encoding.Default.GetBytes(strTemp)
        ' The URL block is sized to the encoded path. The length goes in dwRequestUrlLen, with no
        ' terminator.
        struPTXML.pRequestUrl = Marshal.AllocHGlobal(m_szUrl.Length)
        Marshal.Copy(m_szUrl, 0, struPTXML.pRequestUrl, m_szUrl.Length)
        struPTXML.dwRequestUrlLen = m_szUrl.Length
        ' strTemp is reused to hold the request body once the URL bytes have been copied.
        strTemp = m_strInputXml
        If ("" = strTemp) Then
            struPTXML.pInBuffer = System.IntPtr.Zero
            struPTXML.dwInSize = 0
        Else
            ' dwInSize must be a byte count, so a non-ASCII body takes more bytes than characters;
            ' the ASCII search JSON has equal counts.
            m_szStatusBuf = System.Text.Encoding.UTF8.GetBytes(strTemp)

            struPTXML.pInBuffer = Marshal.AllocHGlobal(m_szStatusBuf.Length)
            Marshal.Copy(m_szStatusBuf, 0, struPTXML.pInBuffer, m_szStatusBuf.Length)
            struPTXML.dwInSize = CUInt(m_szStatusBuf.Length)
        End If

        struPTXML.pOutBuffer = Marshal.AllocHGlobal(OutBufferLen)

        ' Zero-filling lets a reply shorter than the buffer be trimmed back to its text.
        For i As Integer = 0 To OutBufferLen - 1
            Marshal.WriteByte(struPTXML.pOutBuffer, i, 0)
        Next i

        ' Tells the SDK how much room the output buffer has.
        struPTXML.dwOutSize = OutBufferLen
        struPTXML.byRes = New Byte(31) {}

        Try
            ' The struct's current pointer and size values are copied here, so struPTXML must be
            ' complete before this line.
            ptrCfg = Marshal.AllocHGlobal(Marshal.SizeOf(struPTXML))
            Marshal.StructureToPtr(struPTXML, ptrCfg, False)
        Catch ex As ArgumentException
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Sets Last_Time to getdate() on the ZFM_Machine row for MachID, with the id passed as a
    ''' parameter. Open sits outside the Try, so a connection failure reaches the caller, while
    ''' errors from the update itself are swallowed.
    ''' </summary>
    Function Save_LastTime(MachID As String) As Boolean
        Dim sqlstr As String = "update ZFM_Machine set Last_Time = getdate()  Where MachID=@MachID"
        Dim cn = New Data.SqlClient.SqlConnection(sqlcon)
        cn.Open()
        Try
            Dim cmd = New Data.SqlClient.SqlCommand(sqlstr, cn)
            cmd.Parameters.AddWithValue("@MachID", MachID)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        cn.Close()
    End Function
End Class
