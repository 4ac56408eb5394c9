Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports SellaVex.HCEHomeCMS
Imports SellaVex.HCEHomeSS

''' <summary>
''' Fetches face pictures and record counts from EHome devices through PTXML ISAPI requests. It
''' moves each picture from the temp folder into the web picture folder and records the photo path
''' in ZFP_Person. The fields struPTXML, m_szUrl, ptrCfg, strTemp and m_strInputXml are shared by
''' Count_Face, Count_Person and getFace, so calls on one instance must not run at the same time.
''' </summary>
Public Class C_getFaceEhome
    Public tmpSTORAGE_PATH As String 'Path เก็บรูปภาพแบบยาว
    Public webPicturePATH As String 'Path เก็บรูปภาพแบบย่อ
    ''' <summary>
    ''' Each request passes this structure to C_ConfigMethod and then copies it back. The request
    ''' method frees its request, input and output buffers once the request ends.
    ''' </summary>
    Public struPTXML As NET_EHOME_PTXML_PARAM = New NET_EHOME_PTXML_PARAM
    ''' <summary>
    ''' A 1024-byte URL buffer that is passed into every C_ConfigMethod and taken back from it after
    ''' each ConfigMethod call.
    ''' </summary>
    Public m_szUrl(1024 - 1) As Byte
    Dim strTemp As String
    Dim m_strInputXml As String
    ''' <summary>
    ''' Holds the unmanaged block for the current request in Count_Person and getFace. The method
    ''' that made the request frees it when the request ends.
    ''' </summary>
    Dim ptrCfg As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Only getFace reads this field, and it sets the field to 30720 before each search, so the
    ''' starting value of 1024 is never used in that method.
    ''' </summary>
    Dim OutBufferLen As Integer = 1024

    ''' <summary>
    ''' webPicturePATH is where getFace leaves the finished pictures. tmpStorage, under the
    ''' application start folder, holds raw downloads until they are renamed. CreateDirectory also
    ''' creates any missing parent folders.
    ''' </summary>
    Sub New(ByVal myServerPath As String)
        webPicturePATH = myServerPath
        If Not Directory.Exists(webPicturePATH) Then
            Directory.CreateDirectory(webPicturePATH)
        End If

        tmpSTORAGE_PATH = Application.StartupPath & "\tmpStorage" '---> ใช้เป็น Folder ชั่วคราวสำหรับเซฟรูปก่อน
        If Not Directory.Exists(tmpSTORAGE_PATH) Then
            Directory.CreateDirectory(tmpSTORAGE_PATH)
        End If
    End Sub
    ''' <summary>
    ''' Copies dwFileLen bytes from pFileBuf into the temp folder under two names built from
    ''' strFilename. It then writes the first name into the caller's PicPath block at pFilepath.
    ''' Colons become underscores because Windows file names cannot contain them.
    ''' </summary>
    Public Sub FaceSaveToCom(ByVal strFilename As String, ByVal pFileBuf As IntPtr, ByVal dwFileLen As Integer, ByVal pFilepath As IntPtr, ByVal main_ As Mainserver)
        strFilename = strFilename.Replace(":"c, "_"c)
        ' strFilename2 keeps the full colon-free name. Only the .jpg/.png branch below shortens
        ' it.
        Dim strFilename2 As String = strFilename.Replace(":"c, "_"c)
        Dim strTemp = "/home/config/pic/enrlFace"
        ' A name that contains the enrollment path keeps only the text before it. For example,
        ' "dev1/home/config/pic/enrlFace/x.jpg" becomes "dev1".
        If strFilename.Contains(strTemp) Then
            Dim NewLoc As Integer = strFilename.IndexOf(strTemp)
            strFilename = strFilename.Substring(0, NewLoc)
        ElseIf (strFilename.Contains(".jpg") OrElse strFilename.Contains(".png")) AndAlso (Not strFilename.Contains("_00.jpg")) Then
            strFilename = strFilename.Substring(0, strFilename.Length - &H12)
            strFilename2 = strFilename2.Substring(0, strFilename2.Length - &HE)
        ElseIf strFilename.Contains("_00.jpg") Then
            strFilename = strFilename.Substring(0, strFilename.Length - &H15)
        End If

        Dim strphotoname As String = tmpSTORAGE_PATH & "\" & strFilename
        Dim strphotoname2 As String = tmpSTORAGE_PATH & "\" & strFilename2

        Try
            ' The file is written only when the built path still resolves inside the temp folder.
            ' Otherwise the write is skipped without any message.
            If IsUnderFolder(tmpSTORAGE_PATH, strphotoname) Then
                Using fs As New FileStream(strphotoname, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    ' The array is sized from dwFileLen, so a length of 0 gives an empty array and
                    ' writes nothing.
                    Dim bt(dwFileLen - 1) As Byte
                    Marshal.Copy(pFileBuf, bt, 0, dwFileLen)
                    fs.Write(bt, 0, dwFileLen)
                    fs.Flush()
                    fs.Close()
                End Using
            End If
        Catch ex As Exception

        End Try

        ' The first write has its own Try, so a failure there is swallowed and this second copy is
        ' still attempted.
        Try
            If IsUnderFolder(tmpSTORAGE_PATH, strphotoname2) Then
                Using fs As New FileStream(strphotoname2, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    Dim bt1(dwFileLen - 1) As Byte
                    Marshal.Copy(pFileBuf, bt1, 0, dwFileLen)
                    fs.Write(bt1, 0, dwFileLen)
                    fs.Flush()
                    fs.Close()
                End Using
            End If
        Catch ex As Exception

        End Try

        ' Init is called before Path is set. The path is padded to 100 characters with NULs and
        ' encoded in the system default ANSI code page.
        Dim PicFilepath As New PicPath
        PicFilepath.Init()
        PicFilepath.Path = System.Text.Encoding.Default.GetBytes(strphotoname.PadRight(100, ChrW(0)))

        Dim pNewPath As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(PicFilepath))
        ' The structure is written into the caller's memory at pFilepath, so the caller must
        ' supply a block at least as large as PicPath.
        Marshal.StructureToPtr(PicFilepath, pFilepath, False)
        Marshal.FreeHGlobal(pNewPath)
    End Sub
    ''' <summary>
    ''' True when the downloaded file (Surl), its fallback name and the person's picture name
    ''' (strfpid) all stay inside the temp and picture folders.
    ''' </summary>
    Private Function IsInsideFolders(ByVal Surl As String, ByVal strfpid As String) As Boolean
        ' The second check drops the last four characters of Surl, which is the fallback file name
        ' getFace tries. Math.Max keeps the length from going negative when Surl is shorter than
        ' four characters.
        Return IsUnderFolder(tmpSTORAGE_PATH, tmpSTORAGE_PATH & "\" & Surl) AndAlso IsUnderFolder(tmpSTORAGE_PATH, tmpSTORAGE_PATH & "\" & Left(Surl, Math.Max(Surl.Length - 4, 0))) AndAlso
            IsUnderFolder(tmpSTORAGE_PATH, tmpSTORAGE_PATH & "\" & strfpid) AndAlso IsUnderFolder(webPicturePATH, webPicturePATH & "\" & strfpid)
    End Function
    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments are resolved before the comparison. The
    ''' root always ends with exactly one separator, so a sibling such as "C:\app\tmpStorage2\x"
    ''' does not match "C:\app\tmpStorage". For example, "C:\app\tmpStorage\..\x.jpg" resolves to
    ''' "C:\app\x.jpg" and fails. The folder itself also fails, and any path that GetFullPath
    ''' rejects returns False.
    ''' </summary>
    Private Shared Function IsUnderFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Try
            Dim root As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full As String = Path.GetFullPath(candidate)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends a GET to FDLib/Count and returns the recordDataNumber of the entry whose FDID is "1",
    ''' whatever Face_DataBaseNo holds. It returns 0 when the request fails, when the reply is
    ''' empty, or when no entry has FDID "1", because Count_Face then keeps its default value.
    ''' </summary>
    Public Function Count_Face(ByVal Machine As C_MachineEHome, ByVal Employee As String, ByVal Face_DataBaseNo As String, ByVal Face_LibType As String, ByVal Main As Mainserver) As Integer
        Dim Reply As String = String.Empty

        '----------- ตรวจสอบจำนวนรูป -----------------
        strTemp = "/ISAPI/Intelligent/FDLib/Count?format=json"
        ' The empty Reply string is passed as the request body for this GET.
        Reply = ""

        Dim BufferLen As Integer = 1024
        Dim PtrCfg_ As IntPtr = IntPtr.Zero
        ' ConfigMethod receives the URL, the body and the buffer length. The struct and URL buffer
        ' are then copied back into the fields, and PtrCfg_ is the block handed to the SDK call.
        Dim oMethod = New C_ConfigMethod(struPTXML, m_szUrl)
        oMethod.ConfigMethod(PtrCfg_, strTemp, Reply, BufferLen)
        struPTXML = oMethod.struPTXML
        m_szUrl = oMethod.m_szUrl

        ' When the SDK call fails, all four unmanaged blocks are freed before returning 0.
        If (Not NET_ECMS_GetPTXMLConfig(Machine.m_iUserID, PtrCfg_)) Then
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(PtrCfg_)
            Return 0
        End If
        '-------------------------------------------------------------------------------

        Dim RecieveData As String = String.Empty

        ' dwOutSize limits how much of the output buffer is read, and the reply is read as ANSI
        ' text.
        RecieveData = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)

        Dim CountZ = 0
        Dim IsReady As Boolean = False
        If (RecieveData <> String.Empty) Then
            Dim faceRoot As Root = JsonConvert.DeserializeObject(Of Root)(RecieveData)
            ' Deserializing without a type gives a JSON object that is indexed by key at run time.
            ' For example, {"FDRecordDataInfo":[{"FDID":"1","recordDataNumber":25}]} returns 25.
            Dim countReply As Object = JsonConvert.DeserializeObject(RecieveData)
            For Each record In countReply("FDRecordDataInfo")
                If record("FDID").ToString = "1" Then
                    Count_Face = CInt(record("recordDataNumber").ToString)
                    Exit For
                End If
            Next
        End If
        '------------------------------
        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(PtrCfg_)
        Return Count_Face
    End Function
    ''' <summary>
    ''' Sends a GET to UserInfo/Count with the current m_strInputXml as the body and reads the user
    ''' count out of the reply text by hand. It returns 0 when the request fails or when no number
    ''' is found.
    ''' </summary>
    Public Function Count_Person(ByVal m_lUserID As Integer, ByVal Main As Mainserver) As Integer
        Dim PersonCount As Integer = 0
        strTemp = "/ISAPI/AccessControl/UserInfo/Count?format=json"
        Dim BufferLen As Integer = 1024
        Dim oMethod = New C_ConfigMethod(struPTXML, m_szUrl)
        oMethod.ConfigMethod(ptrCfg, strTemp, m_strInputXml, BufferLen)
        struPTXML = oMethod.struPTXML
        m_szUrl = oMethod.m_szUrl

        If Not NET_ECMS_GetPTXMLConfig(m_lUserID, ptrCfg) Then
            Main.WriteText_To_Listbox("Count_Person|Error:" & NET_ECMS_GetLastError())
            Marshal.FreeHGlobal(struPTXML.pRequestUrl)
            Marshal.FreeHGlobal(struPTXML.pInBuffer)
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Marshal.FreeHGlobal(ptrCfg)
            Return 0
        End If

        Dim RecieveData As String = String.Empty
        Try
            RecieveData = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)
        Catch ex As System.ArgumentException
            Main.WriteText_To_Listbox("Memory Exception")
            Marshal.FreeHGlobal(struPTXML.pOutBuffer)
            Return 0
        End Try

        Dim countText As String = ""
        Dim CountT = 0
        Dim IsReady As Boolean = False
        If (RecieveData <> String.Empty) Then
            ' The count is taken from the first digit after the last colon, up to the next line
            ' feed. In a reply that ends "\"userNumber\": 42\n}\n}", j stops at '4', z stops at
            ' the line feed, and countText is "42".
            Dim lastColon = RecieveData.LastIndexOf(":")
            For j = lastColon To RecieveData.Length - 1
                ' This test is true only for the characters '0' to '9'. Non-digits before the
                ' number are skipped.
                If Not (RecieveData.Chars(j) < "0"c OrElse RecieveData.Chars(j) > "9"c) Then
                    For z = j To RecieveData.Length - 1
                        If RecieveData(z) = vbLf Then
                            countText = RecieveData.Substring(j, (z - j))
                            IsReady = True
                            Exit For
                        End If
                    Next
                End If
                ' If no line feed follows the digits, IsReady stays False and PersonCount stays 0.
                If IsReady = True Then
                    PersonCount = CInt(countText)
                    Exit For
                End If
            Next
        End If

        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)

        Return PersonCount
    End Function
    ''' <summary>
    ''' When Employee is set, getFace searches for that one FPID. When Employee is empty, it pages
    ''' through the whole library three records at a time. Each match's picture must already be in
    ''' the temp folder, the same folder FaceSaveToCom writes to, under the tail of its faceURL or
    ''' that tail minus four characters. The function returns a comma-separated list of FPIDs whose
    ''' pictures were not fetched. It returns an empty string when every picture was fetched, and
    ''' Nothing when a request fails.
    ''' </summary>
    Public Function getFace(ByVal Machine As C_MachineEHome, ByVal Employee As String, ByVal Face_DataBaseNo As String, ByVal Face_LibType As String, ByVal Main As Mainserver) As String
        Dim Reply As String = String.Empty
        Dim strPersonID As String = ""
        If (Employee <> "") Then
            strTemp = "/ISAPI/Intelligent/FDLib/FDSearch?format=json"
            ' The search body asks for at most one result, starting at position 0, filtered by
            ' library type, FDID and FPID.
            m_strInputXml = "{""searchResultPosition"":0,""maxResults"":1,""faceLibType"":""" & Face_LibType & """,""FDID"":""" & Face_DataBaseNo & """,""FPID"":""" & Employee & """}"
            ' Search replies carry picture URLs, so the output buffer is enlarged to 30720 bytes
            ' for them.
            OutBufferLen = 30720
            Dim oMethod = New C_ConfigMethod(struPTXML, m_szUrl)
            oMethod.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
            struPTXML = oMethod.struPTXML
            m_szUrl = oMethod.m_szUrl

            ' A failed POST frees the request blocks and exits before getFace is assigned, so the
            ' caller receives Nothing.
            If Not NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
                Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->C_getFace|Error  : " & NET_ECMS_GetLastError())

                Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                Marshal.FreeHGlobal(struPTXML.pInBuffer)
                Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                Marshal.FreeHGlobal(ptrCfg)
                Exit Function
            End If

            Reply = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)

            If (Reply <> String.Empty) Then
                Dim faceRoot As Root = JsonConvert.DeserializeObject(Of Root)(Reply)
                ' Pictures are processed only when statusCode is 1 and exactly one record matches.
                ' Any other statusCode leaves strPersonID empty.
                If (faceRoot.statusCode = 1) Then
                    If (faceRoot.totalMatches = 1) Then
                        Dim MyFpid As String = String.Empty
                        For Each Item As MatchListItem In faceRoot.MatchList
                            Dim Surl As String = Item.faceURL
                            ' With an empty URL the FPID is reported as not fetched. Exit For is
                            ' enough here because at most one item is returned.
                            If Surl = String.Empty Then
                                Main.WriteText_To_Listbox("FacePicUrl เป็นค่า null ระบบไม่สามารถดึงรูปมาได้ !!!")
                                If strPersonID = "" Then
                                    strPersonID = Item.FPID
                                Else
                                    strPersonID = strPersonID + "," + Item.FPID
                                End If
                                Exit For
                            End If
                            Dim downloadPrefix As String = "/kms/services/rest/dataInfoService/downloadFile?id="
                            Dim picPrefix As String = "/pic"
                            ' Substring removes as many leading characters as the prefix has,
                            ' which is exact only when the URL starts with the prefix. For
                            ' example,
                            ' "/kms/services/rest/dataInfoService/downloadFile?id=AB12.jpg"
                            ' becomes "AB12.jpg".
                            If Surl.Contains(downloadPrefix) Then
                                Dim Mylen = downloadPrefix.Length
                                Surl = Surl.Substring(Mylen, Surl.Length - Mylen)
                            ElseIf Surl.Contains(picPrefix) Then
                                ' Dropping five characters removes "/pic" and the separator after
                                ' it, so "/pic/AB12.jpg" becomes "AB12.jpg".
                                Surl = Surl.Substring(5, Surl.Length - 5)
                            End If
                            Dim downloadedPath As String = tmpSTORAGE_PATH
                            Dim strfpid As String = Item.FPID & ".jpg"
                            downloadedPath = downloadedPath & "\" & Surl
                            ' A picture URL or person ID that leads out of the temp or picture folder counts as a
                            ' picture that could not be fetched.
                            Dim IsInside As Boolean = IsInsideFolders(Surl, strfpid)

                            ''-------------ลบรูปภาพ-------------------
                            Try
                                ' An older FPID.jpg in the temp folder is removed first so the
                                ' rename below does not hit an existing target. The File.Exists
                                ' check then confirms that the old file is gone.
                                If IsInside Then My.Computer.FileSystem.DeleteFile(tmpSTORAGE_PATH & "\" & strfpid)
                            Catch ex As Exception
                            End Try


                            If IsInside AndAlso (Not File.Exists(tmpSTORAGE_PATH & "\" & strfpid)) Then
                                Try
                                    Try
                                        ' RenameFile takes only a new name, so the file stays in
                                        ' the temp folder. CopyFile then overwrites any earlier
                                        ' copy in the web folder.
                                        My.Computer.FileSystem.RenameFile(downloadedPath, strfpid)
                                        My.Computer.FileSystem.CopyFile(tmpSTORAGE_PATH & "\" & strfpid, webPicturePATH & "\" & strfpid, True)
                                    Catch ex As Exception
                                        ' The FPID joins the returned list here, before the
                                        ' fallback attempt, so it stays listed whichever way the
                                        ' fallback ends.
                                        If strPersonID = "" Then
                                            strPersonID = Item.FPID
                                        Else
                                            strPersonID = strPersonID + "," + Item.FPID
                                        End If

                                        Dim NewSurl = Surl
                                        ' The fallback name drops the last four characters, so
                                        ' "AB12.jpg" becomes "AB12". A Surl shorter than four
                                        ' characters throws here and ends in the outer Catch.
                                        NewSurl = NewSurl.Substring(0, NewSurl.Length - 4)
                                        downloadedPath = tmpSTORAGE_PATH & "\" & NewSurl
                                        My.Computer.FileSystem.RenameFile(downloadedPath, strfpid)
                                        My.Computer.FileSystem.CopyFile(tmpSTORAGE_PATH & "\" & strfpid, webPicturePATH & "\" & strfpid, True)
                                    End Try
                                Catch ex As Exception
                                    ' The fallback name failed too; the picture is already listed as not fetched.
                                    Continue For
                                End Try

                                Try
                                    ' Once the copy is in the web folder, the renamed temp file is
                                    ' removed.
                                    My.Computer.FileSystem.DeleteFile(tmpSTORAGE_PATH & "\" & strfpid)
                                Catch ex As Exception
                                End Try

                                Try
                                    ' Removes whichever of the two possible download names is
                                    ' still left in the temp folder. If that file is already gone,
                                    ' the error is swallowed.
                                    Dim Newpart = Surl
                                    Newpart = Newpart.Substring(0, Newpart.Length - 4)
                                    My.Computer.FileSystem.DeleteFile(tmpSTORAGE_PATH & "\" & Newpart)
                                Catch ex As Exception
                                End Try

                                ' The database path is updated only after the picture has reached
                                ' the web folder.
                                UpdateBioPhotoPath(Item.FPID)
                                Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> รับรูปรหัส : " & Employee & " สำเร็จ")
                            Else
                                ' Reached when a path would leave the allowed folders or when the
                                ' old temp file could not be deleted.
                                Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->C_getFace|Get Face Pic Error:" + Item.FPID)
                                If (strPersonID = "") Then
                                    strPersonID = Item.FPID
                                Else
                                    strPersonID = strPersonID + "," + Item.FPID
                                End If
                            End If
                        Next

                    Else
                        Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> ไม่มีรูปภาพรหัส " & Employee & " ในเครื่อง !! ")
                    End If
                End If
            End If
        Else
            ' The library count decides how many pages are requested.
            Dim CountZ = Count_Face(Machine, 1, Face_DataBaseNo, Face_LibType, Main)
            Dim i As Integer
            Dim oMethod = New C_ConfigMethod(struPTXML, m_szUrl)
            ' The loop runs from 0 to CountZ inclusive in steps of 3. For example, with CountZ = 7
            ' the positions are 0, 3 and 6, and with CountZ = 0 a single request is still made at
            ' position 0.
            For i = 0 To CountZ Step 3
                strTemp = "/ISAPI/Intelligent/FDLib/FDSearch?format=json"
                m_strInputXml = "{""searchResultPosition"":" & i & ",""maxResults"":3,""faceLibType"":""" & Face_LibType & """,""FDID"":""" & Face_DataBaseNo & """}"
                OutBufferLen = 30720
                oMethod.ConfigMethod(ptrCfg, strTemp, m_strInputXml, OutBufferLen)
                struPTXML = oMethod.struPTXML
                m_szUrl = oMethod.m_szUrl

                ' A failed page ends the whole scan and returns Nothing, so FPIDs collected on
                ' earlier pages are not returned.
                If Not NET_ECMS_PostPTXMLConfig(Machine.m_iUserID, ptrCfg) Then
                    Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->C_getFace|Error : " & NET_ECMS_GetLastError())

                    Marshal.FreeHGlobal(struPTXML.pRequestUrl)
                    Marshal.FreeHGlobal(struPTXML.pInBuffer)
                    Marshal.FreeHGlobal(struPTXML.pOutBuffer)
                    Marshal.FreeHGlobal(ptrCfg)
                    Exit Function
                End If

                Try
                    Reply = Marshal.PtrToStringAnsi(struPTXML.pOutBuffer, struPTXML.dwOutSize)
                Catch ex As Exception

                End Try

                If (Reply <> String.Empty) Then
                    Dim faceRoot As Root = JsonConvert.DeserializeObject(Of Root)(Reply)
                    If (faceRoot.statusCode = 1) Then
                        ' Unlike the single-person branch, any positive match count is accepted
                        ' here, and MatchList can still be missing.
                        If (faceRoot.totalMatches > 0) Then
                            Dim MyFpid As String = String.Empty
                            If Not IsNothing(faceRoot.MatchList) Then
                                For Each Item As MatchListItem In faceRoot.MatchList
                                    Dim Surl As String = Item.faceURL
                                    If Surl = String.Empty Then
                                        Main.WriteText_To_Listbox("FacePicUrl เป็นค่า null ระบบไม่สามารถดึงรูปมาได้ !!!")
                                        If strPersonID = "" Then
                                            strPersonID = Item.FPID
                                        Else
                                            strPersonID = strPersonID + "," + Item.FPID
                                        End If
                                        ' Continue For skips only this item, so the rest of the
                                        ' page is still processed.
                                        Continue For
                                    End If
                                    Dim downloadPrefix As String = "/kms/services/rest/dataInfoService/downloadFile?id="
                                    Dim picPrefix As String = "/pic"
                                    If Surl.Contains(downloadPrefix) Then
                                        Dim Mylen = downloadPrefix.Length
                                        Surl = Surl.Substring(Mylen, Surl.Length - Mylen)
                                    ElseIf Surl.Contains(picPrefix) Then
                                        Surl = Surl.Substring(5, Surl.Length - 5)
                                    End If
                                    Dim downloadedPath As String = tmpSTORAGE_PATH
                                    Dim strfpid As String = Item.FPID & ".jpg"
                                    downloadedPath = downloadedPath & "\" & Surl
                                    ' A picture URL or person ID that leads out of the temp or picture folder counts as a
                                    ' picture that could not be fetched.
                                    Dim IsInside As Boolean = IsInsideFolders(Surl, strfpid)

                                    ''-------------ลบรูปภาพ-------------------
                                    Try
                                        If IsInside Then My.Computer.FileSystem.DeleteFile(tmpSTORAGE_PATH & "\" & strfpid)
                                    Catch ex As Exception
                                    End Try

                                    If IsInside AndAlso (Not File.Exists(tmpSTORAGE_PATH & "\" & strfpid)) Then
                                        Try
                                            Try
                                                My.Computer.FileSystem.RenameFile(downloadedPath, strfpid)
                                                My.Computer.FileSystem.CopyFile(tmpSTORAGE_PATH & "\" & strfpid, webPicturePATH & "\" & strfpid, True)
                                            Catch ex As Exception
                                                If strPersonID = "" Then
                                                    strPersonID = Item.FPID
                                                Else
                                                    strPersonID = strPersonID + "," + Item.FPID
                                                End If
                                                Dim NewSurl = Surl
                                                NewSurl = NewSurl.Substring(0, NewSurl.Length - 4)
                                                downloadedPath = tmpSTORAGE_PATH & "\" & NewSurl
                                                My.Computer.FileSystem.RenameFile(downloadedPath, strfpid)
                                                My.Computer.FileSystem.CopyFile(tmpSTORAGE_PATH & "\" & strfpid, webPicturePATH & "\" & strfpid, True)
                                            End Try
                                        Catch ex As Exception
                                            ' The fallback name failed too; the picture is already listed as not fetched.
                                            Continue For
                                        End Try

                                        Try
                                            My.Computer.FileSystem.DeleteFile(tmpSTORAGE_PATH & "\" & strfpid)
                                        Catch ex As Exception
                                        End Try

                                        Try
                                            Dim Newpart = Surl
                                            Newpart = Newpart.Substring(0, Newpart.Length - 4)
                                            My.Computer.FileSystem.DeleteFile(tmpSTORAGE_PATH & "\" & Newpart)
                                        Catch ex As Exception
                                        End Try

                                        UpdateBioPhotoPath(Item.FPID)
                                    Else
                                        Main.WriteText_To_Listbox(Machine.DeviceID_ & "-->C_getFace|Get Face Pic Error:" + Item.FPID)
                                        If (strPersonID = "") Then
                                            strPersonID = Item.FPID
                                        Else
                                            strPersonID = strPersonID + "," + Item.FPID
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            Main.WriteText_To_Listbox(Machine.DeviceID_ & "--> ไม่มีรูปภาพรหัส " & Employee & " ในเครื่อง !! ")
                        End If
                    End If
                End If
                ' DoEvents lets the form handle messages between pages. Any handler that runs
                ' meanwhile must not call into this instance, because it shares the request
                ' fields.
                System.Windows.Forms.Application.DoEvents()
            Next
        End If
        ' Frees the blocks left by the last request.
        Marshal.FreeHGlobal(struPTXML.pRequestUrl)
        Marshal.FreeHGlobal(struPTXML.pInBuffer)
        Marshal.FreeHGlobal(struPTXML.pOutBuffer)
        Marshal.FreeHGlobal(ptrCfg)
        getFace = strPersonID
    End Function
    ''' <summary>
    ''' Sets BioPhotoPath to "/pers/biophoto/&lt;P&gt;.jpg" and CommitTimeBioPhoto to the current
    ''' time for the row whose PersonCardID is P. The ? placeholders carry no names, so the three
    ''' values must be added in the order their placeholders appear.
    ''' </summary>
    Public Sub UpdateBioPhotoPath(ByVal P As String)
        Try
            Dim myConnExe As New connExecute(0)
            myConnExe.sqlStr = " Update ZFP_Person set BioPhotoPath=?,CommitTimeBioPhoto=? where PersonCardID=?"
            myConnExe.cmdConnection()
            myConnExe.sqlParameter_Value("@p1", "NV", "/pers/biophoto/" & P & ".jpg")
            myConnExe.sqlParameter_Value("@p2", "D", Now)
            myConnExe.sqlParameter_Value("@p3", "NV", P)
            myConnExe.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            cExecute.Close()
        End Try
    End Sub
End Class
