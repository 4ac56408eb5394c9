' Queries and configures access-control devices through the device SDK's pass-through calls. Each
' public method sends one ISAPI request and then either stores part of the reply in the machine's
' database row or writes a status line to the main form's list box. Every request follows the same
' path. A C_ConfigMethod builder is given the shared request struct and URL buffer and fills the
' config pointer. The struct is copied back, the SDK Get, Post, Put or Delete call runs against
' the device's login ID, and the struct's URL, input and output buffers plus the config pointer
' are released with FreeHGlobal. Readings go to Save_LastTime, which stamps Last_Time and writes
' one named column. The struct, URL buffer, config pointer, URL string and request body are
' instance fields that each call rewrites, so calls on one instance must not overlap.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.Drawing

''' <summary>
''' Methods return False when the SDK call reports failure or the reply length cannot be read. Most
''' parse or status problems after a successful call are swallowed and still return True.
''' </summary>
Public Class C_Info

    ''' <summary>
    ''' After the SDK call, pOutBuffer and dwOutSize hold the device's reply. They are read before
    ''' the buffers are freed, and the struct is refilled by the builder on the next call.
    ''' </summary>
    Public struPTXML As HCEHomeCMS.NET_EHOME_PTXML_PARAM
    ''' <summary>
    ''' 256-byte URL buffer. It is handed to each builder and replaced by the builder's copy
    ''' afterwards.
    ''' </summary>
    Dim m_szUrl(255) As Byte
    Dim strTemp As String
    ''' <summary>
    ''' Request body shared across methods. The Post and Put methods that need a body set it first.
    ''' Count_Person, deviceInfo, Networkinterface, Networkinterface2, reboot and ClearBioPhoto pass
    ''' it on unchanged, so what they send depends on which method last ran on this instance
    ''' (Nothing if none has).
    ''' </summary>
    Dim m_strInputXml As String
    ''' <summary>
    ''' Config pointer built by C_ConfigMethod, passed to the SDK call and freed on the success and
    ''' SDK-failure paths. Count_Face uses a local pointer instead.
    ''' </summary>
    Dim ptrCfg As IntPtr = IntPtr.Zero
    Dim OutBufferLen As Integer = 1024
    Dim m_szInputBuffer(1500 - 1) As Byte

#Region "ISAPI"

    ''' <summary>
    ''' Reads the user count with a GET and stores it as UserCount. The JSON reply is cut as plain
    ''' text rather than deserialized. Unlike the other methods, an SDK failure here is not written
    ''' to the list box.
    ''' </summary>
    Public Function Count_Person(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/AccessControl/UserInfo/Count?format=json"

        ' Reply size handed to the builder; this local hides the field of the same name.
        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        ' The builder's struct and URL buffer are read back so the pointers it set up are the ones
        ' freed below.
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        ' GetPTXMLConfig sends the request on the session identified by m_iUserID. On failure all
        ' four buffers are freed before returning False.
        If Not HCEHomeCMS.NET_ECMS_GetPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return False

        Else

            Dim strResponse As String = String.Empty

            Try
                ' Reads dwOutSize bytes as ANSI text. A negative length raises ArgumentException;
                ' then the output buffer is released and False is returned. A zero pointer yields
                ' Nothing, which VB's = treats as equal to String.Empty, so the parse is skipped.
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            Dim countText As String = ""
            Dim nStartNumb As Integer = 0
            Dim Stop_ As Boolean = False

            If Not strResponse = String.Empty Then

                ' Takes the number after the last colon. Example: a reply whose last pair is
                ' "userNumber": 12 followed by a line feed. LastIndexOf finds that colon, the
                ' outer loop passes the space to the digit 1, the inner loop runs to the LF, and
                ' Substring keeps "12". Everything from the first digit to the LF is kept. If no
                ' LF follows, nothing is saved.
                nStartNumb = strResponse.LastIndexOf(":")

                For i As Integer = nStartNumb To strResponse.Length - 1
                    If strResponse(i) >= "0"c AndAlso strResponse(i) <= "9"c Then
                        For j As Integer = i To strResponse.Length - 1
                            If strResponse(j) = vbLf Then
                                countText = strResponse.Substring(i, j - i)
                                Stop_ = True
                                Exit For
                            End If
                        Next

                    End If
                    ' Stop_ is set only after a digits-to-LF run has been cut, so the outer loop
                    ' ends after the first saved value.
                    If Stop_ = True Then

                        ' The cut text is stored as is, without conversion to a number.
                        Save_LastTime(Machine.MachID, countText, "UserCount")

                        Exit For
                    End If
                Next
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function
    ''' <summary>
    ''' Reads the device information as XML, maps it through JSON into DeviceInfoSearchRoot, and
    ''' stores firmware version and release date as FWVersion.
    ''' </summary>
    Public Function deviceInfo(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/System/deviceInfo"

        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        ' On failure, logs the device ID with the SDK's last error code.
        If Not HCEHomeCMS.NET_ECMS_GetPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error deviceInfo :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return False
        Else

            ' This local hides the strTemp field for the rest of the method and holds the reply,
            ' not the URL.
            Dim strTemp As String

            Try
                strTemp = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strTemp = String.Empty Then
                ' Removes NUL characters, which XmlDocument.LoadXml rejects as invalid XML
                ' characters.
                strTemp = strTemp.Replace(Convert.ToChar(0), "")

                Dim doc As XmlDocument = New XmlDocument()
                ' Any failure in loading, converting, mapping or saving is swallowed by the empty
                ' Catch. The buffers are still freed and True is returned, with nothing saved.
                Try
                    doc.LoadXml(strTemp)
                    ' SerializeXmlNode turns the root element into a top-level property. The root
                    ' DeviceInfo element therefore becomes the DeviceInfo key read below.
                    Dim jsonText As String = Newtonsoft.Json.JsonConvert.SerializeXmlNode(doc)


                    Dim deviceInfoRoot As DeviceInfoSearchRoot = JsonConvert.DeserializeObject(Of DeviceInfoSearchRoot)(jsonText)

                    ' The two values are joined with one space. A missing element concatenates as
                    ' empty text.
                    Dim FWVersion As String = deviceInfoRoot.DeviceInfo.firmwareVersion & " " & deviceInfoRoot.DeviceInfo.firmwareReleasedDate

                    Save_LastTime(Machine.MachID, FWVersion, "FWVersion")

                Catch ex As Exception

                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return True
        End If

    End Function
    ''' <summary>
    ''' Posts a condition to the event-count endpoint and stores the total as TransactionCount. The
    ''' reply is parsed the same way as in Count_Person.
    ''' </summary>
    Public Function GetTransaction(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/AccessControl/AcsEventTotalNum?format=json"
        ' Body asks for attendance events with major and minor 0 across serial numbers 1 to
        ' 30000000. It is stored in the shared field, so later methods that do not set a body
        ' resend it.
        m_strInputXml = "{""AcsEventTotalNumCond"": {""major"": 0,""minor"": 0,""beginSerialNo"":1 ,""endSerialNo"":30000000 , ""eventAttribute"":""attendance""}}"

        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        ' PostPTXMLConfig sends m_strInputXml as the request body.
        If Not HCEHomeCMS.NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error GetTransaction :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False

        Else

            Dim strResponse As String = String.Empty
            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException

                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            Dim countText As String = ""
            Dim nStartNumb As Integer = 0
            Dim Stop_ As Boolean = False

            ' An empty or Nothing reply jumps straight to the shared cleanup.
            If strResponse = String.Empty Then GoTo Pre_Finish_

            ' Same digits-up-to-line-feed extraction as Count_Person, starting at the reply's last
            ' colon.
            nStartNumb = strResponse.LastIndexOf(":")

            For i As Integer = nStartNumb To strResponse.Length - 1
                If strResponse(i) >= "0"c AndAlso strResponse(i) <= "9"c Then
                    For j As Integer = i To strResponse.Length - 1
                        If strResponse(j) = vbLf Then
                            countText = strResponse.Substring(i, j - i)
                            Stop_ = True
                            Exit For
                        End If
                    Next

                End If
                If Stop_ = True Then
                    Save_LastTime(Machine.MachID, countText, "TransactionCount")
                    Exit For
                End If
            Next
' Reached after the parse and through the GoTo. Only paths where the SDK call succeeded and the
' reply was read arrive here.
Pre_Finish_:
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function
    ''' <summary>
    ''' Reads interface 1's address settings as XML and stores its ipAddress as IPAddress2.
    ''' </summary>
    Public Function Networkinterface(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/System/Network/interfaces/1/ipAddress"
        ' The larger 5120-byte reply space is used for the XML replies of both network methods.
        Dim OutBufferLen As Integer = 5120

        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_GetPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error Networkinterface :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False

        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try


            If Not strResponse = String.Empty Then

                ' NUL characters are stripped so the XML parsers accept the text.
                strResponse = strResponse.Replace(Convert.ToChar(0), "")
                Dim doc As XmlDocument = New XmlDocument()
                ' A reply that is not well-formed XML frees the request buffers and returns False.
                Try
                    ' XElement.Parse serves only as a well-formedness check; its result is not
                    ' read. A failure here or in LoadXml frees everything and returns False.
                    Dim xmlRoot As XElement = XElement.Parse(strResponse)

                    strResponse = strResponse.Replace(Convert.ToChar(0), "")


                    doc.LoadXml(strResponse)
                Catch ex As Exception
                    Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Marshal.FreeHGlobal(ptrCfg)
                    Return False
                End Try

                ' The root IPAddress element becomes the IPAddress key that NetworkInfoSearchRoot
                ' maps.
                Dim jsonText As String = Newtonsoft.Json.JsonConvert.SerializeXmlNode(doc)

                Dim networkInfoRoot As NetworkInfoSearchRoot = JsonConvert.DeserializeObject(Of NetworkInfoSearchRoot)(jsonText)

                ' An absent ipAddress is stored as empty text. Networkinterface2 writes the same
                ' IPAddress2 column.
                Save_LastTime(Machine.MachID, If(networkInfoRoot.IPAddress.ipAddress Is Nothing, "", networkInfoRoot.IPAddress.ipAddress), "IPAddress2")

            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)


            Return True
        End If

    End Function
    ''' <summary>
    ''' Reads every network interface and stores one address as IPAddress2. It chooses between
    ''' interface "1" and an enabled wireless interface with an SSID.
    ''' </summary>
    Public Function Networkinterface2(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/System/Network/interfaces"
        Dim OutBufferLen As Integer = 5120

        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_GetPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error Networkinterface :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False

        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try


            If Not strResponse = String.Empty Then

                strResponse = strResponse.Replace(Convert.ToChar(0), "")
                Dim doc As XmlDocument = New XmlDocument()
                ' A reply that is not well-formed XML frees the request buffers and returns False.
                Try
                    Dim xmlRoot As XElement = XElement.Parse(strResponse)

                    doc.LoadXml(strResponse)
                Catch ex As Exception
                    Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Marshal.FreeHGlobal(ptrCfg)
                    Return False
                End Try

                Dim jsonText As String = Newtonsoft.Json.JsonConvert.SerializeXmlNode(doc)

                ' DeserializeObject returns a JObject typed as Object, so the lookups below are
                ' late-bound indexers.
                Dim networkJson = JsonConvert.DeserializeObject(jsonText)

                ' SerializeXmlNode turns repeated NetworkInterface elements into a JSON array, but
                ' a single one into a plain object. The loop below handles both shapes.
                Dim networkInterfaceList = networkJson("NetworkInterfaceList")

                Dim Wireless As Boolean = False
                Dim IPAddress As String = ""

                Dim WifiIPAddress As String = ""

                ' With an array, each interface is visited. With a single object, For Each yields
                ' its properties instead. Indexing a property with "id" then throws, and the outer
                ' Catch takes over.
                For Each netInterFace In networkInterfaceList("NetworkInterface")
                    Dim id As Object
                    Try

                        id = netInterFace("id").ToString
                        ' The id is compared as text, since every value converted from XML is a
                        ' string.
                        If id = "1" Then
                            Wireless = True
                            IPAddress = netInterFace("IPAddress")("ipAddress").ToString
                        Else

                            Dim Enable As String
                            Dim SSID As String

                            Try
                                ' A missing Wireless node counts as disabled.
                                Enable = netInterFace("Wireless")("enabled").ToString
                            Catch ex As Exception
                                Enable = "false"
                            End Try

                            Try
                                SSID = netInterFace("Wireless")("ssid").ToString
                            Catch ex As Exception
                                SSID = ""
                            End Try

                            ' Both conditions are required. The loop does not stop here, so the
                            ' last qualifying interface in reply order wins. Example: id 1 with A,
                            ' then id 2 enabled with SSID and B, leaves Wireless False and saves
                            ' B. With id 2 disabled, A is saved.
                            If Enable = "true" And Not SSID = "" Then
                                Wireless = False
                                WifiIPAddress = netInterFace("IPAddress")("ipAddress").ToString
                            End If

                        End If

                    Catch ex As Exception

                        ' Single-interface fallback: reads the address straight from the lone
                        ' object and leaves the loop.
                        Wireless = True
                        IPAddress = networkInterfaceList("NetworkInterface")("IPAddress")("ipAddress").ToString
                        Exit For
                    End Try
                Next

                ' True saves IPAddress, False saves WifiIPAddress. If no interface matched either
                ' branch, Wireless stays False and the empty WifiIPAddress is saved.
                If Wireless Then
                    Save_LastTime(Machine.MachID, If(IPAddress Is Nothing, "", IPAddress), "IPAddress2")
                Else
                    Save_LastTime(Machine.MachID, If(WifiIPAddress Is Nothing, "", WifiIPAddress), "IPAddress2")
                End If

            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)


            Return True
        End If

    End Function
    ''' <summary>
    ''' Reads face-library record counts and stores library "1"'s count as FaceCount. It uses a
    ''' local config pointer and an empty local body, so it neither reads nor changes ptrCfg or
    ''' m_strInputXml.
    ''' </summary>
    Public Function Count_Face(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        Dim InputParamJson As String = String.Empty
        strTemp = "/ISAPI/Intelligent/FDLib/Count?format=json"
        InputParamJson = ""
        Dim OutBufferLen As Integer = 1024
        Dim ptrConfig As IntPtr = IntPtr.Zero

        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrConfig, strTemp, InputParamJson, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_GetPTXMLConfig(Machine.m_iUserID, ptrConfig) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error Count_Face :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrConfig)
            Return False

        Else
            Dim strResponse As String

            strResponse = ""
            ' The format=json query makes the reply JSON, so it is parsed directly without the NUL
            ' strip and XML step.
            strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))

            If Not strResponse = String.Empty Then

                ' Any missing key or parse error is swallowed, and the method still returns True
                ' without saving.
                Try

                    Dim responseJson = JsonConvert.DeserializeObject(strResponse)

                    Dim FDRecordDataInfo = responseJson("FDRecordDataInfo")

                    For Each record In FDRecordDataInfo
                        Dim FDID As String = record("FDID").ToString

                        ' Only library "1" is counted, the same ID that CreateLibBioPhoto creates.
                        ' If no entry has that FDID, nothing is saved.
                        If FDID = "1" Then

                            Dim Count_ As String = record("recordDataNumber").ToString
                            Save_LastTime(Machine.MachID, Count_, "FaceCount")
                            Exit For
                        End If
                    Next

                Catch ex As Exception

                End Try

            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrConfig)

            Return True
        End If

    End Function
    ''' <summary>
    ''' Updates the ZFM_Machine row for MachID, setting Last_Time to the server's getdate() and
    ''' columnName to columnValue. columnName is pasted into the SQL as a column identifier, so it
    ''' must name an existing column. Callers here pass UserCount, FWVersion, TransactionCount,
    ''' IPAddress2 or FaceCount. The value and MachID go in as parameters.
    ''' </summary>
    Public Function Save_LastTime(ByVal MachID As String, ByVal columnValue As String, ByVal columnName As String) As Boolean

        Dim connection = New SqlClient.SqlConnection(ModulClass.sqlcon)
        ' Open is outside the Try, so a connection failure propagates. In deviceInfo and
        ' Count_Face their own Try swallows it; in the other callers it reaches their caller.
        connection.Open()
        Try
            Dim sql = "update ZFM_Machine set Last_Time = getdate()," & columnName & "=@Value"
            sql = sql & " Where MachID=@MachID"
            Dim com As New SqlClient.SqlCommand(sql, connection)
            ' A Nothing value is stored as empty text.
            com.Parameters.AddWithValue("@Value", If(columnValue, ""))
            com.Parameters.AddWithValue("@MachID", MachID)
            ' A MachID with no row updates nothing. SQL errors are swallowed by the empty Catch,
            ' and the connection is closed afterwards.
            com.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        connection.Close()

    End Function
    ''' <summary>
    ''' Sends a PUT to the reboot endpoint and logs the ResponseStatus code from the XML reply. A
    ''' 20480-byte reply space is requested.
    ''' </summary>
    Public Function reboot(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/System/reboot"

        Dim OutBufferLen As Integer = 1024 * 20
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        ' The body is whatever m_strInputXml holds from the last method that set it.
        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error reboot :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return False

        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strResponse = String.Empty Then
                strResponse = strResponse.Replace(Convert.ToChar(0), "")

                Dim doc As XmlDocument = New XmlDocument()

                Try
                    ' The XML reply is converted to JSON, where the root ResponseStatus element
                    ' becomes a top-level key. Both nested Trys swallow failures, so a malformed
                    ' reply logs nothing and still returns True.
                    doc.LoadXml(strResponse)

                    Dim jsonText As String = Newtonsoft.Json.JsonConvert.SerializeXmlNode(doc)

                    Try
                        Dim responseJson = JsonConvert.DeserializeObject(jsonText)

                        Dim ResponseStatus = responseJson("ResponseStatus")
                        Dim statusCode As String = ResponseStatus("statusCode").ToString

                        ' The code is compared as text. Example: "1" logs success, while "4" logs
                        ' an error line ending in 4.
                        If statusCode = "1" Then

                            Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> reboot success")

                        Else

                            Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error reboot StatusCode : " & ResponseStatus("statusCode").ToString)

                        End If
                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True

        End If

    End Function
    ''' <summary>
    ''' Sets event storage to time mode with TimeNow as the check time, and logs the JSON reply's
    ''' status.
    ''' </summary>
    Public Function ClearTransaction(Machine As C_MachineEHome, Main As Mainserver, TimeNow As String) As Boolean

        strTemp = "/ISAPI/AccessControl/AcsEvent/StorageCfg?format=json"
        ' TimeNow is inserted verbatim between quotes. It must be in a format the device accepts
        ' and contain no double quote or backslash, or the body is not valid JSON.
        m_strInputXml = "{""EventStorageCfg"":{""mode"":""time"",""checkTime"":""" & TimeNow & """}}"

        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error ClearTransaction :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return False
        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strResponse = String.Empty Then
                Try
                    ' The reply is JSON with statusCode at the top level. A reply without that key
                    ' throws inside the Try, so nothing is logged.
                    Dim responseJson = JsonConvert.DeserializeObject(strResponse)
                    If responseJson("statusCode").ToString = "1" Then

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> ClearTransaction success")

                    Else

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error ClearTransaction StatusCode : " & responseJson("statusCode").ToString)

                    End If

                Catch ex As Exception
                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function
    ''' <summary>
    ''' Uses the same storage endpoint as ClearTransaction but switches to cycle mode, which needs
    ''' no check time.
    ''' </summary>
    Public Function SetCycleMode(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/AccessControl/AcsEvent/StorageCfg?format=json"
        m_strInputXml = "{""EventStorageCfg"":{""mode"":""cycle""}}"

        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error SetCycleMode :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strResponse = String.Empty Then
                Try
                    Dim responseJson = JsonConvert.DeserializeObject(strResponse)

                    If responseJson("statusCode").ToString = "1" Then

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> SetCycleMode success")

                    Else

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error SetCycleMode StatusCode : " & responseJson("statusCode").ToString)

                    End If

                Catch ex As Exception

                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function
    Public Function ClearAttPhoto(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/AccessControl/ClearPictureCfg?format=json"
        ' Requests clearing of captured or verification pictures only, leaving face pictures
        ' (facePicture false). ClearUserpic sends the opposite flags to the same endpoint.
        m_strInputXml = "{""ClearPictureCfg"":{""ClearFlags"":{""facePicture"":false,""capOrVerifyPicture"":true}}}"

        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error ClearAttPhoto :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strResponse = String.Empty Then
                Try
                    Dim responseJson = JsonConvert.DeserializeObject(strResponse)

                    If responseJson("statusCode").ToString = "1" Then

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> ClearAttPhoto success")

                    Else

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error ClearAttPhoto StatusCode : " & responseJson("statusCode").ToString)

                    End If

                Catch ex As Exception

                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function
    Public Function ClearBioPhoto(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        ' Sends a DELETE to the face-library endpoint with no library ID in the URL. The body is
        ' whatever m_strInputXml last held.
        strTemp = "/ISAPI/Intelligent/FDLib?format=json"
        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        ' DeletePTXMLConfig is the only delete-type call in this class; the reply is checked like
        ' the other JSON status replies.
        If Not HCEHomeCMS.NET_ECMS_DeletePTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error ClearBioPhoto :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strResponse = String.Empty Then
                Try
                    Dim responseJson = JsonConvert.DeserializeObject(strResponse)

                    If responseJson("statusCode").ToString = "1" Then

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> ClearBioPhoto success")

                    Else

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error ClearBioPhoto StatusCode : " & responseJson("statusCode").ToString)

                    End If

                Catch ex As Exception

                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return True
        End If

    End Function
    Public Function ClearUserpic(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/AccessControl/ClearPictureCfg?format=json"
        ' Requests clearing of face pictures only (capOrVerifyPicture false), the reverse of
        ' ClearAttPhoto.
        m_strInputXml = "{""ClearPictureCfg"":{""ClearFlags"":{""facePicture"":true,""capOrVerifyPicture"":false}}}"

        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error ClearUserpic :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return False
        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strResponse = String.Empty Then
                Try
                    Dim responseJson = JsonConvert.DeserializeObject(strResponse)

                    If responseJson("statusCode").ToString = "1" Then

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> ClearUserpic success")

                    Else

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error ClearUserpic StatusCode : " & responseJson("statusCode").ToString)

                    End If

                Catch ex As Exception

                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return True
        End If

    End Function

#End Region


    ''' <summary>
    ''' Posts a new face library and stays silent on success, logging only a status code other than
    ''' "1".
    ''' </summary>
    Public Function CreateLibBioPhoto(Machine As C_MachineEHome, Main As Mainserver) As Boolean

        strTemp = "/ISAPI/Intelligent/FDLib?format=json"
        ' Creates library FDID "1" of type blackFD named Default. This is the library whose record
        ' count Count_Face reads.
        m_strInputXml = "{""FDID"": ""1"",""faceLibType"": ""blackFD"",""name"":""Default""}"

        Dim OutBufferLen As Integer = 1024
        Dim MYCONFIG As New C_ConfigMethod(struPTXML, m_szUrl)
        MYCONFIG.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
        struPTXML = MYCONFIG.struPTXML
        m_szUrl = MYCONFIG.m_szUrl

        If Not HCEHomeCMS.NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) Then

            Main.WriteText_To_Listbox(Machine.DeviceID_ + "-->Error ClearBioPhoto :" & HCEHomeCMS.NET_ECMS_GetLastError())

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return False
        Else

            Dim strResponse As String = String.Empty

            Try
                strResponse = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, CType(struPTXML.dwOutSize, Integer))
            Catch ex As ArgumentException
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Return False
            End Try

            If Not strResponse = String.Empty Then
                Try
                    Dim responseJson = JsonConvert.DeserializeObject(strResponse)

                    ' The empty success branch means only non-"1" codes reach the list box. An SDK
                    ' failure is still logged above with its error code.
                    If responseJson("statusCode").ToString = "1" Then
                    Else

                        Main.WriteText_To_Listbox(Machine.DeviceID_ + "--> Error CreateLibBioPhoto StatusCode : " & responseJson("statusCode").ToString)

                    End If

                Catch ex As Exception

                End Try
            End If

            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)

            Return True
        End If

    End Function

End Class
