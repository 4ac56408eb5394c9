' Reads access-card numbers from a device through the HCEHomeCMS interop layer and copies them
' into the CardProx column of ZFP_Person in SQL Server, and SetCard writes one card back to the
' device. getCard posts a JSON card search. It does this either for one employee, saving the first
' card through SaveCard, or for all cards in pages of 30, where Count_Card supplies the total and
' each page is written by one batched UPDATE. C_ConfigMethod builds each request from the shared
' struPTXML and m_szUrl fields. Every method frees its unmanaged request blocks before it returns.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json


Public Class C_getCard
    ''' <summary>
    ''' Request descriptor shared by all methods. After each request its pointer fields name the
    ''' unmanaged URL, input and output blocks that must be freed.
    ''' </summary>
    Public struPTXML As New HCEHomeCMS.NET_EHOME_PTXML_PARAM
    Public m_szUrl(1023) As Byte
    Dim strTemp As String
    Dim m_strInputXml As String
    ''' <summary>
    ''' Pointer to the request that ConfigMethod sets up. It is what the Post call receives, and it
    ''' is freed together with the struPTXML blocks.
    ''' </summary>
    Dim ptrCfg As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Output size passed to ConfigMethod. getCard sets it to 10240 before each search, while
    ''' Count_Card uses its own local value of 1024.
    ''' </summary>
    Dim OutBufferLen As Integer = 1024
    Dim m_szInputBuffer(1499) As Byte
    ''' <summary>
    ''' With a non-empty Employee, only that employee's card is fetched and saved. With an empty
    ''' Employee, every card on the device is paged through and updated in bulk.
    ''' </summary>
    Public Sub getCard(ByVal Machine As C_MachineEHome, ByVal Employee As String, ByVal Main As Mainserver)
        strTemp = "/ISAPI/AccessControl/CardInfo/Search?format=json"
        If Not Employee = "" Then
            ' JsonConvert.ToString quotes and escapes the employee number, so quotes or
            ' backslashes in it cannot break the JSON.
            m_strInputXml = "{""CardInfoSearchCond"":{""searchID"":""1"",""searchResultPosition"":0," & """maxResults"":30,""EmployeeNoList"":[{""employeeNo"":" & JsonConvert.ToString(Employee) & "}]" & "}}"
            OutBufferLen = 10240
            Dim Con As New C_ConfigMethod(struPTXML, m_szUrl)
            Con.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
            ' The filled request fields are read back from Con so that the FreeHGlobal calls
            ' release the blocks ConfigMethod allocated.
            struPTXML = Con.struPTXML
            m_szUrl = Con.m_szUrl
            If (HCEHomeCMS.NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) = False) Then
                Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Get_Person|Error : " & HCEHomeCMS.NET_ECMS_GetLastError())
                Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
                Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)




                Exit Sub
            End If

            Dim strText As String = ""
            ' Reads dwOutSize bytes of the output block as ANSI text.
            strText = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)
            If Not (strText = "") Then
                Dim getinformation = JsonConvert.DeserializeObject(Of CardInfoSearchRoot)(strText)
                If getinformation.CardInfoSearch.responseStatusStrg.Equals("OK") Then
                    For Each card As CardInfo In getinformation.CardInfoSearch.CardInfo
                        ' Exit For makes only the first returned card count, even when the device
                        ' reports several for the employee.
                        SaveCard(card.employeeNo, card.cardNo)
                        Exit For
                    Next
                ElseIf getinformation.CardInfoSearch.responseStatusStrg.Equals("NO MATCH") Then
                End If
            End If
        Else
            ' Count_Card returns 0 when its request fails. The loop below then still runs once, at
            ' position 0.
            Dim count As Integer = Count_Card(Machine.m_iUserID)
            Dim Con As New C_ConfigMethod(struPTXML, m_szUrl)
            Dim n As Integer = 1
            Dim no As Integer = 1
            ' The position advances by the page size of 30. For example, a count of 65 requests
            ' positions 0, 30 and 60, and a count of 60 requests the same three positions.
            For searchresultp As Integer = 0 To count Step 30
                Dim sqlrun As New System.Text.StringBuilder
                Dim cardParams As New List(Of SqlClient.SqlParameter)
                ' n restarts per page, so the parameter names run @e1..@e30 and @c1..@c30 again.
                ' This keeps each UPDATE to at most 60 parameters when the device honours
                ' maxResults.
                n = 1
                ' The previous page's blocks are freed before the next request; the last page's
                ' are freed after the loop.
                If searchresultp > 0 Then
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)
                End If
                m_strInputXml = "{""CardInfoSearchCond"":{""searchID"":""1"",""searchResultPosition"":" & searchresultp & ",""maxResults"":30}}"
                OutBufferLen = 10240
                ' One Con is reused for every page. Each call builds fresh blocks, and the
                ' previous page's blocks have already been freed above.
                Con.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
                struPTXML = Con.struPTXML
                m_szUrl = Con.m_szUrl
                If Not HCEHomeCMS.NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->Get_Person|Error : " & HCEHomeCMS.NET_ECMS_GetLastError())

                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)
                    Exit Sub
                End If

                Dim strText As String = ""
                strText = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)
                If Not (strText = "") Then
                    Dim getinformation = JsonConvert.DeserializeObject(Of CardInfoSearchRoot)(strText)
                    ' numOfMatches and totalMatches are strings, so these tests rely on Visual
                    ' Basic converting them to numbers at run time.
                    If Not (getinformation.CardInfoSearch.numOfMatches = 0) Then
                        If getinformation.CardInfoSearch.totalMatches > 0 Then
                            For Each card As CardInfo In getinformation.CardInfoSearch.CardInfo
                                If n = 1 Then
                                    ' Each card becomes one VALUES row of parameter placeholders.
                                    ' Only the first row has no leading comma, giving for example
                                    ' (@e1,@c1),(@e2,@c2).
                                    sqlrun.AppendLine("(@e" & n & ",@c" & n & ")")
                                Else
                                    sqlrun.AppendLine(",(@e" & n & ",@c" & n & ")")
                                End If
                                ' A missing employeeNo or cardNo is sent as an empty string rather
                                ' than a null parameter.
                                cardParams.Add(New SqlClient.SqlParameter("@e" & n, If(card.employeeNo, "")))
                                cardParams.Add(New SqlClient.SqlParameter("@c" & n, If(card.cardNo, "")))
                                n = n + 1
                                no = no + 1
                            Next
                            If Not sqlrun.ToString.Length = 0 Then
                                ' sqlcon is the connection string held outside this class, and a
                                ' new connection is opened per page.
                                Dim SqlConnectionUpdateCard As New SqlClient.SqlConnection(sqlcon)
                                SqlConnectionUpdateCard.Open()
                                Try
                                    ' The parameterised VALUES list becomes a derived table
                                    ' em(PersonCardID, CardProx). Only persons whose PersonCardID
                                    ' matches a returned employeeNo get a new CardProx. sqlStr is
                                    ' shared outside this method and keeps the last statement for
                                    ' the error log.
                                    sqlStr = " Update ZFP_Person SET ZFP_Person.CardProx =b.CardProx " &
                                        " FROM ZFP_Person inner join (  select * from (values  " & sqlrun.ToString & ") as em (PersonCardID,CardProx) ) as b on ZFP_Person.PersonCardID = b.PersonCardID  "

                                    Dim SqlCommandUpdateCard As New SqlClient.SqlCommand(sqlStr, SqlConnectionUpdateCard)
                                    SqlCommandUpdateCard.Parameters.AddRange(cardParams.ToArray())
                                    SqlCommandUpdateCard.ExecuteNonQuery()
                                Catch ex As Exception
                                    ' A failed page is logged with a timestamp, stack trace and
                                    ' the SQL text, and paging continues with the next position.
                                    Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & "-->" & sqlStr)
                                End Try
                                SqlConnectionUpdateCard.Close()
                            End If
                        End If
                    End If
                End If
                ' Lets the UI thread process messages between page requests.
                Application.DoEvents()
            Next
        End If

        ' Frees the blocks of the last request, for both the single-employee and paged branches.
        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)


    End Sub
    ''' <summary>
    ''' Returns the device's card count, or 0 when the Get request fails or no number can be read
    ''' from the response.
    ''' </summary>
    Public Function Count_Card(ByVal m_lUserID As Integer) As Integer
        Dim strTemp As String = String.Empty
        Dim strInputXml As String = String.Empty
        strTemp = "/ISAPI/AccessControl/CardInfo/Count?format=json"
        strInputXml = String.Empty


        Dim OutBufferLen As Integer = 1024
        Dim ptrCfg As IntPtr = IntPtr.Zero
        Dim Con As New C_ConfigMethod(struPTXML, m_szUrl)
        Con.ConfigMethod(ptrCfg, strTemp, strInputXml, OutBufferLen)
        struPTXML = Con.struPTXML
        m_szUrl = Con.m_szUrl
        ' Unlike the searches, the count uses the Get call with an empty input body.
        If HCEHomeCMS.NET_ECMS_GetPTXMLConfig(m_lUserID, ptrCfg) = False Then

            Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)


            Return 0
        End If

        Dim strText As String = ""
        strText = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)
        Dim strNumber As String = ""
        Dim lastPos As Integer = 0
        Dim isStartNum As Boolean = False
        If Not strText = String.Empty Then

            ' The number is taken from after the last colon in the response. The scan goes to the
            ' first digit and then up to the next line feed. For example, text ending in ": 42"
            ' followed by a line feed yields "42" and returns 42.
            lastPos = strText.LastIndexOf(":")

            For i As Integer = lastPos To strText.Length - 1
                If strText(i) >= "0"c AndAlso strText(i) <= "9"c Then
                    For j As Integer = i To strText.Length - 1
                        If strText(j) = vbLf Then
                            strNumber = strText.Substring(i, (j - i))
                            isStartNum = True
                            Exit For
                        End If
                    Next
                End If

                ' If no line feed follows the digits, isStartNum stays False, and Count_Card keeps
                ' its default of 0.
                If isStartNum = True Then
                    Count_Card = CInt(strNumber)
                    Exit For
                End If
            Next
        End If

        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Runtime.InteropServices.Marshal.FreeHGlobal(ptrCfg)
        Return Count_Card

    End Function
    ''' <summary>
    ''' Sets CardProx for one person, but only when a ZFP_Person row with that PersonCardID already
    ''' exists. Single quotes are doubled before being placed in the SQL text.
    ''' </summary>
    Private Sub SaveCard(ByVal strEmployeeNo As String, ByVal cardNo As String)

        Dim connExe As New connExecute(0)
        Dim count_ As Integer = 0

        connExe.Open()

        count_ = connExe.ExecuteScalar("select count(PersonCardID) as C  from ZFP_Person with(nolock) " & _
                     "Where PersonCardID= '" & Replace(strEmployeeNo, "'", "''") & "' ", Nothing)
        ' Clears any parameters from the count query before the update text is set on the same
        ' connExecute.
        connExe.SqlParameterClear()
        If count_ > 0 Then
            connExe.sqlStr = "update ZFP_Person" &
                " set CardProx = '" & Replace(cardNo, "'", "''") & "' " &
                    "Where PersonCardID= '" & Replace(strEmployeeNo, "'", "''") & "' "
            connExe.cmdTxt()
            Try
                ' An exception from the update is caught and not reported, so the caller cannot
                ' tell whether the row changed.
                connExe.ExecuteNonQuery()
            Catch ex As Exception

            End Try


        End If
        connExe.Close()
    End Sub

    ''' <summary>
    ''' Sends one card number for an employee to the device with the Put call. Unlike the other
    ''' methods, it builds the unmanaged request by hand instead of through C_ConfigMethod.
    ''' </summary>
    Public Sub SetCard(ByVal Machine As C_MachineEHome, ByVal Employee As String, ByVal CardNo As String, ByVal Main As Mainserver)
        Dim strUrl As String = String.Empty
        Dim strInputXml As String = String.Empty
        strUrl = "/ISAPI/AccessControl/CardInfo/SetUp?format=json"
        strInputXml = "{""CardInfo"":{""employeeNo"":" & JsonConvert.ToString(If(Employee, "")) & "," &
                    """cardNo"":" & JsonConvert.ToString(If(CardNo, "")) & ",""cardType"":""normalCard""}}"
        ' m_szUrl is replaced by an array of exactly the URL's length, and its bytes are copied
        ' into a 300-byte block.
        m_szUrl = Text.Encoding.UTF8.GetBytes(strUrl)
        struPTXML.pRequestUrl = Runtime.InteropServices.Marshal.AllocHGlobal(300)
        Runtime.InteropServices.Marshal.Copy(m_szUrl, 0, struPTXML.pRequestUrl, m_szUrl.Length)
        struPTXML.dwRequestUrlLen = m_szUrl.Length


        strUrl = strInputXml
        If "" = strUrl Then
            struPTXML.pInBuffer = IntPtr.Zero
            struPTXML.dwInSize = 0
        Else
            m_szInputBuffer = System.Text.Encoding.UTF8.GetBytes(strUrl)
            ' The input block is at least 10 KB, or as large as the JSON when that is longer.
            ' dwInSize records only the JSON's actual length.
            struPTXML.pInBuffer = Runtime.InteropServices.Marshal.AllocHGlobal(Math.Max(10 * 1024, m_szInputBuffer.Length))
            Runtime.InteropServices.Marshal.Copy(m_szInputBuffer, 0, struPTXML.pInBuffer, m_szInputBuffer.Length)
            struPTXML.dwInSize = m_szInputBuffer.Length

        End If
        ' The 10240-byte output block is zeroed byte by byte before the call, and dwOutSize is set
        ' to that full size.
        struPTXML.pOutBuffer = Runtime.InteropServices.Marshal.AllocHGlobal(10 * 1024)
        For i As Integer = 0 To 10240 - 1
            Runtime.InteropServices.Marshal.WriteByte(struPTXML.pOutBuffer, i, CByte(0))
        Next
        struPTXML.dwOutSize = 10240
        ' byRes is given 32 elements before StructureToPtr copies the whole descriptor into its
        ' own unmanaged block. fDeleteOld is False because that block is newly allocated.
        ReDim struPTXML.byRes(31)
        Dim ptrStruPTXML As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Marshal.SizeOf(struPTXML))
        Runtime.InteropServices.Marshal.StructureToPtr(struPTXML, ptrStruPTXML, False)

        ' A failure is logged with the device, the employee and the SDK's last error, and all four
        ' blocks are freed before returning.
        If Not HCEHomeCMS.NET_ECMS_PutPTXMLConfig(Machine.m_iUserID, ptrStruPTXML) Then
            Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->SetCard : " & Employee & "|Error : " & HCEHomeCMS.NET_ECMS_GetLastError())
            Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Runtime.InteropServices.Marshal.FreeHGlobal(ptrStruPTXML)
            Exit Sub
        End If


        Dim strText As String = String.Empty
        strText = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)
        If Not strText = String.Empty Then
            ' The reply is parsed as a ResponseStatus object.
            Dim objResponseStatus As ResponseStatus = JsonConvert.DeserializeObject(Of ResponseStatus)(strText)
            If objResponseStatus.statusCode = 1 Then

            End If
        End If

        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Runtime.InteropServices.Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Runtime.InteropServices.Marshal.FreeHGlobal(ptrStruPTXML)
    End Sub
End Class

''' <summary>
''' The root object of the search response JSON, holding the CardInfoSearch member.
''' </summary>
Public Class CardInfoSearchRoot
    Public Property CardInfoSearch As CardInfoSearch
End Class
''' <summary>
''' Holds the search result status text, the match counts kept as strings, and the list of returned
''' cards.
''' </summary>
Public Class CardInfoSearch
    Public Property searchID As String
    Public Property responseStatusStrg As String
    Public Property numOfMatches As String
    Public Property totalMatches As String
    Public Property CardInfo As List(Of CardInfo)
End Class

''' <summary>
''' One card entry from the search response. getCard reads only employeeNo and cardNo.
''' </summary>
Public Class CardInfo
    Public Property employeeNo As String
    Public Property cardNo As String
    Public Property cardType As String
    Public Property leaderCard As String
End Class
