' Sends ISAPI JSON requests to an access-control device through CHCNetSDK.NET_DVR_STDXMLConfig and
' logs each reply to the Mainserver list box. SendXML_Del sends a fixed ClearData PUT built from
' three flag values. SendXML_CountTime sends a TimeAttendanceNum GET, parses the attendance number
' from the JSON reply and passes a positive value to Update_Count. Update_Count writes that value
' to the ZFM_Machine row for MachID. Before calling, the caller sets m_lUserID as the SDK session
' handle and sets IP for log prefixes. Each send allocates unmanaged buffers for the URL, body,
' output, status and both marshalled structs, then frees them after reading the reply.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports SellaVex.ModulClass

Public Class C_XML
    ''' <summary>
    ''' 3 * 1024 * 1024 = 3,145,728 bytes; this is the size of both the output and status buffers,
    ''' and the same value is declared to the SDK as their capacity.
    ''' </summary>
    Private Const XML_ABILITY_OUT_LEN As UInteger = 3 * 1024 * 1024
    Private Main As Mainserver
    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub
    Public MachID As Double
    Public IP As String
    ''' <summary>
    ''' Stays -1 until a caller assigns the session handle, and is passed unchanged to
    ''' NET_DVR_STDXMLConfig.
    ''' </summary>
    Public m_lUserID As Integer = -1
    ''' <summary>
    ''' The three arguments are pasted verbatim into the JSON body, so each must already be a JSON
    ''' literal; for example, "true", "false", "false" gives {"ClearData": { "ClearEvent": true,
    ''' "ClearAttendance":&lt;tab&gt;false, "ClearAllData":false}}.
    ''' </summary>
    Public Sub SendXML_Del(ClearEvent As String, ClearAttendance As String, ClearAllData As String)
        Dim strRequestUrl As String = "PUT /ISAPI/AccessControl/ClearData?format=json"
        Dim strInBuffer As String = " {" + """ClearData""" + ":" + " { " + """ClearEvent""" + ": " + ClearEvent + ", " + """ClearAttendance""" + ":" + vbTab + ClearAttendance + ", " + """ClearAllData""" + ":" + ClearAllData + "}" + "} "
        Dim encode As Encoding = System.Text.Encoding.GetEncoding("utf-8")
        ' After the round trip through UTF-8, GetByteCount below matches the exact byte array
        ' copied into ptrIn.
        strInBuffer = encode.GetString(encode.GetBytes(strInBuffer))
        Dim inlen As Integer = encode.GetByteCount(strInBuffer)
        ' The URL is marshalled as ANSI, and its length comes from the character count; this
        ' matches the byte count for this plain ASCII URL.
        Dim ptrUrl As IntPtr = Marshal.StringToCoTaskMemAnsi(strRequestUrl)
        Dim ptrOutByte As IntPtr = Marshal.AllocHGlobal(CInt(XML_ABILITY_OUT_LEN))
        Dim ptrStatusByte As IntPtr = Marshal.AllocHGlobal(CInt(XML_ABILITY_OUT_LEN))
        Dim ptrIn As IntPtr = Marshal.AllocHGlobal(inlen)
        Dim struInput As New CHCNetSDK.NET_DVR_XML_CONFIG_INPUT()
        Dim struOutput As New CHCNetSDK.NET_DVR_XML_CONFIG_OUTPUT()
        struInput.dwSize = CType(Marshal.SizeOf(struInput), UInteger)
        struInput.lpRequestUrl = ptrUrl
        struInput.dwRequestUrlLen = CType(strRequestUrl.Length, UInteger)
        Marshal.Copy(encode.GetBytes(strInBuffer), 0, ptrIn, inlen)
        struInput.lpInBuffer = ptrIn
        struInput.dwInBufferSize = CType(inlen, UInteger)
        struOutput.dwSize = CType(Marshal.SizeOf(struOutput), UInteger)
        struOutput.lpOutBuffer = ptrOutByte
        struOutput.dwOutBufferSize = XML_ABILITY_OUT_LEN
        struOutput.lpStatusBuffer = ptrStatusByte
        struOutput.dwStatusSize = XML_ABILITY_OUT_LEN
        ' StructureToPtr copies the fully filled structs into unmanaged memory, so later changes
        ' to the managed copies do not reach the SDK.
        Dim ptrStruIn As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(struInput))
        Marshal.StructureToPtr(struInput, ptrStruIn, False)
        Dim ptrStruOut As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(struOutput))
        Marshal.StructureToPtr(struOutput, ptrStruOut, False)
        ' Both branches are empty, so the reply buffers are read whether or not the call succeeds.
        If Not CHCNetSDK.NET_DVR_STDXMLConfig(m_lUserID, ptrStruIn, ptrStruOut) Then
        Else
        End If
        ' The URL is a fixed PUT, so of these four checks only the PUT branch runs; it logs the
        ' status buffer rather than the output buffer.
        If strRequestUrl.IndexOf("GET") <> -1 Then
            Dim byOutputXml As [Byte]() = New [Byte](XML_ABILITY_OUT_LEN - 1) {}
            Marshal.Copy(ptrOutByte, byOutputXml, 0, byOutputXml.Length)
            ' The whole 3 MB buffer is decoded here, including any bytes after the reply.
            Dim sXmlInfo As String = System.Text.Encoding.UTF8.GetString(byOutputXml)
            Main.WriteText_To_Listbox(IP + "-->C_XML|SendXML_Del:" + strInBuffer + " " + sXmlInfo)

        ElseIf strRequestUrl.IndexOf("PUT") <> -1 Then
            Dim byOutputXml As [Byte]() = New [Byte](XML_ABILITY_OUT_LEN - 1) {}
            Marshal.Copy(ptrStatusByte, byOutputXml, 0, byOutputXml.Length)
            Dim sXmlInfo As String = System.Text.Encoding.UTF8.GetString(byOutputXml)
            Main.WriteText_To_Listbox(IP + "-->C_XML|SendXML_Del:" + strInBuffer + " " + sXmlInfo)
        End If
        If strRequestUrl.IndexOf("POST") <> -1 Then
            Dim byOutputXml As [Byte]() = New [Byte](XML_ABILITY_OUT_LEN - 1) {}
            Marshal.Copy(ptrOutByte, byOutputXml, 0, byOutputXml.Length)
            Dim sXmlInfo As String = System.Text.Encoding.UTF8.GetString(byOutputXml)
            Main.WriteText_To_Listbox(IP + "-->C_XML|SendXML_Del:" + strInBuffer + " " + sXmlInfo)
        End If
        If strRequestUrl.IndexOf("DELETE") <> -1 Then
            Dim byOutputXml As [Byte]() = New [Byte](XML_ABILITY_OUT_LEN - 1) {}
            Marshal.Copy(ptrOutByte, byOutputXml, 0, byOutputXml.Length)
            Dim sXmlInfo As String = System.Text.Encoding.UTF8.GetString(byOutputXml)
            Main.WriteText_To_Listbox(IP + "-->C_XML|SendXML_Del:" + strInBuffer + " " + sXmlInfo)
        End If
        ' Each AllocHGlobal is paired with FreeHGlobal, and the CoTaskMem URL with FreeCoTaskMem;
        ' the buffers must stay alive until the copies above are done.
        Marshal.FreeHGlobal(ptrStruIn)
        Marshal.FreeHGlobal(ptrStruOut)
        Marshal.FreeHGlobal(ptrOutByte)
        Marshal.FreeHGlobal(ptrStatusByte)
        Marshal.FreeHGlobal(ptrIn)
        Marshal.FreeCoTaskMem(ptrUrl)
    End Sub
    ''' <summary>
    ''' ContenStr is sent unchanged as the request body and is also echoed in the log line.
    ''' </summary>
    Public Sub SendXML_CountTime(ContenStr As String)
        Dim strRequestUrl As String = "GET /ISAPI/AccessControl/TimeAttendanceNum?format=json"

        Dim strInBuffer As String = ContenStr
        Dim encode As Encoding = System.Text.Encoding.GetEncoding("utf-8")
        strInBuffer = encode.GetString(encode.GetBytes(strInBuffer))
        Dim inlen As Integer = encode.GetByteCount(strInBuffer)
        Dim ptrUrl As IntPtr = Marshal.StringToCoTaskMemAnsi(strRequestUrl)
        Dim ptrOutByte As IntPtr = Marshal.AllocHGlobal(CInt(XML_ABILITY_OUT_LEN))
        Dim ptrStatusByte As IntPtr = Marshal.AllocHGlobal(CInt(XML_ABILITY_OUT_LEN))
        Dim ptrIn As IntPtr = Marshal.AllocHGlobal(inlen)
        Dim struInput As New CHCNetSDK.NET_DVR_XML_CONFIG_INPUT()
        Dim struOutput As New CHCNetSDK.NET_DVR_XML_CONFIG_OUTPUT()
        struInput.dwSize = CType(Marshal.SizeOf(struInput), UInteger)
        struInput.lpRequestUrl = ptrUrl
        struInput.dwRequestUrlLen = CType(strRequestUrl.Length, UInteger)
        Marshal.Copy(encode.GetBytes(strInBuffer), 0, ptrIn, inlen)
        struInput.lpInBuffer = ptrIn
        struInput.dwInBufferSize = CType(inlen, UInteger)
        struOutput.dwSize = CType(Marshal.SizeOf(struOutput), UInteger)
        struOutput.lpOutBuffer = ptrOutByte
        struOutput.dwOutBufferSize = XML_ABILITY_OUT_LEN
        struOutput.lpStatusBuffer = ptrStatusByte
        struOutput.dwStatusSize = XML_ABILITY_OUT_LEN
        Dim ptrStruIn As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(struInput))
        Marshal.StructureToPtr(struInput, ptrStruIn, False)
        Dim ptrStruOut As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(struOutput))
        Marshal.StructureToPtr(struOutput, ptrStruOut, False)
        If Not CHCNetSDK.NET_DVR_STDXMLConfig(m_lUserID, ptrStruIn, ptrStruOut) Then
        Else
        End If
        ' The URL starts with GET, so this branch always runs.
        If strRequestUrl.IndexOf("GET") <> -1 Then
            Dim byOutputXml As [Byte]() = New [Byte](XML_ABILITY_OUT_LEN - 1) {}
            Marshal.Copy(ptrOutByte, byOutputXml, 0, byOutputXml.Length)
            ' Only the reply the device returned is decoded, not the rest of the buffer.
            struOutput = CType(Marshal.PtrToStructure(ptrStruOut, GetType(CHCNetSDK.NET_DVR_XML_CONFIG_OUTPUT)), CHCNetSDK.NET_DVR_XML_CONFIG_OUTPUT)
            ' dwReturnedXMLSize is read from the struct re-read out of ptrStruOut, because the
            ' managed struOutput is a copy made before the call.
            Dim sXmlInfo As String = System.Text.Encoding.UTF8.GetString(byOutputXml, 0, CInt(struOutput.dwReturnedXMLSize))
            Main.WriteText_To_Listbox(IP + "-->C_XML|SendXML_CountTime:" + ContenStr + " " + sXmlInfo)
            Try
                ' With late binding, the JObject is indexed by name. For
                ' {"TimeAttendanceCount":{"attendanceNumber":42}}, the result is "42", Val gives
                ' 42 and the count is updated. A zero or non-numeric value gives Val 0 and is
                ' skipped. Malformed JSON or a missing outer key throws and is swallowed, leaving
                ' the stored count unchanged.
                Dim jsonObject As Object = JsonConvert.DeserializeObject(sXmlInfo)
                Dim attendanceNumber As String = jsonObject("TimeAttendanceCount")("attendanceNumber") & ""
                If Val(attendanceNumber) > 0 Then Update_Count(Val(attendanceNumber))
            Catch ex As Exception
            End Try

        End If
        Marshal.FreeHGlobal(ptrStruIn)
        Marshal.FreeHGlobal(ptrStruOut)
        Marshal.FreeHGlobal(ptrOutByte)
        Marshal.FreeHGlobal(ptrStatusByte)
        Marshal.FreeHGlobal(ptrIn)
        Marshal.FreeCoTaskMem(ptrUrl)
    End Sub
    ''' <summary>
    ''' Returns False after a successful update and True only when an exception was caught; Cno is
    ''' stored as given.
    ''' </summary>
    Public Function Update_Count(Cno As Double) As Boolean
        Update_Count = False
        Dim sqlstr As String = Nothing
        Try

            ' Parameterized update of every row whose MachID matches; matching zero rows raises no
            ' error and still returns False.
            sqlstr = "Update ZFM_Machine set  TransactionCount=@Cno  Where MachID= @MachID"
            Using Sqlconn = New SqlConnection(sqlcon)
                Sqlconn.Open()
                Dim sqlcomd As New SqlCommand(sqlstr, Sqlconn)
                sqlcomd.Parameters.AddWithValue("@Cno", Cno)
                sqlcomd.Parameters.AddWithValue("@MachID", MachID)
                sqlcomd.ExecuteNonQuery()
                Sqlconn.Close()
            End Using
        Catch ex As Exception
            Update_Count = True
            ' The error log line carries a timestamp, the exception message, the stack trace and
            ' the SQL text.
            Main.WriteError_To_Listbox(IP + "-->C_XML|" + "Update_Count:" + Format(Now(), "dd-MMM-yyy HH:mm ") + ex.Message + "|" + ex.StackTrace + vbCrLf + "-->" + sqlstr)
        End Try
    End Function

End Class
