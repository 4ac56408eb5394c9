' Downloads access-control events for a time window from a device and records each event that
' carries a picture as a bitmap file plus a database row. GETEVEN_ opens a remote-configuration
' session on the machine's logged-in user ID and polls it one record at a time. Each record goes
' to ProcessAcsEvent, which passes those with picture data to SavePictureToLocal; that method
' writes the file and then calls Insert_DB. The path fields are overwritten for every saved
' picture and are shared by all calls on the instance.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices

Public Class C_GetPicture
    ''' <summary>
    ''' Working paths for the picture being saved: the base folder, the full file path, and the bare
    ''' file name that is also stored in the database row.
    ''' </summary>
    Private path_temperature As String
    Private path_temperatureFile As String
    Private temperatureFile As String
    ''' <summary>
    ''' Main receives log lines. Machine supplies the session user ID, the IP used as a log prefix,
    ''' and the MachID used in file names and rows.
    ''' </summary>
    Private Main As Mainserver
    Private Machine As C_Machine
    Sub New(ByVal xMain As Mainserver, ByVal CMachine As C_Machine)
        Main = xMain
        Machine = CMachine
    End Sub

    ''' <summary>
    ''' Fetches the events between TS and TE and handles them in the order the device returns them.
    ''' The loop ends on completion, on failure, on an unknown status, or when a save throws. Times
    ''' are copied field by field, so seconds are the finest resolution and the DateTime Kind plays
    ''' no part.
    ''' </summary>
    Sub GETEVEN_(ByVal TS As Date, ByVal TE As Date)
        Dim lGetAcsEvent As Integer = -1
        Dim MinorType As String = Nothing
        Dim MajorType As String = Nothing
        Dim struAcsEventCond As New CHCNetSDK.NET_DVR_ACS_EVENT_COND

        struAcsEventCond.Init()
        struAcsEventCond.dwSize = Marshal.SizeOf(struAcsEventCond)
        MajorType = "Event"
        struAcsEventCond.dwMajor = 0
        MinorType = "All"
        struAcsEventCond.dwMinor = 0

        struAcsEventCond.struStartTime.dwYear = TS.Year
        struAcsEventCond.struStartTime.dwMonth = TS.Month
        struAcsEventCond.struStartTime.dwDay = TS.Day
        struAcsEventCond.struStartTime.dwHour = TS.Hour
        struAcsEventCond.struStartTime.dwMinute = TS.Minute
        struAcsEventCond.struStartTime.dwSecond = TS.Second

        struAcsEventCond.struEndTime.dwYear = TE.Year
        struAcsEventCond.struEndTime.dwMonth = TE.Month
        struAcsEventCond.struEndTime.dwDay = TE.Day
        struAcsEventCond.struEndTime.dwHour = TE.Hour
        struAcsEventCond.struEndTime.dwMinute = TE.Minute
        struAcsEventCond.struEndTime.dwSecond = TE.Second

        ' Records reach the file and database only when they come back with a non-zero
        ' dwPicDataLen.
        struAcsEventCond.byPicEnable = 1
        struAcsEventCond.szMonitorID = ""
        struAcsEventCond.wInductiveEventType = &HFFFF

        ' The condition is copied into unmanaged memory of its marshalled size. That buffer is
        ' held until the loop ends and is freed both on the start-failure path and after the loop.
        Dim size As UInteger = struAcsEventCond.dwSize
        Dim lpCond As IntPtr = Marshal.AllocHGlobal(CInt(size))
        Marshal.StructureToPtr(struAcsEventCond, lpCond, False)
        lGetAcsEvent = CHCNetSDK.NET_DVR_StartRemoteConfig(Machine.m_iUserID, CHCNetSDK.NET_DVR_GET_ACS_EVENT, lpCond,
                                                          CInt(size), Nothing, IntPtr.Zero)

        ' -1 means the session never started, so only the condition buffer needs freeing before
        ' the SDK error code is logged.
        If lGetAcsEvent = -1 Then
            Marshal.FreeHGlobal(lpCond)
            Main.WriteText_To_Listbox(Machine.IP_ + "-->C_GetPicture|GETEVEN_ : NET_DVR_StartRemoteConfig FAIL, ERROR CODE" + CHCNetSDK.NET_DVR_GetLastError.ToString + "")
            Return
        End If
        Dim iStatus As Integer = 0
        Dim Loopre As Boolean = True
        ' One result structure and one buffer size are reused for every record, so each successful
        ' call overwrites the previous record before it is processed.
        Dim struResult As New CHCNetSDK.NET_DVR_ACS_EVENT_CFG
        struResult.dwSize = Marshal.SizeOf(struResult)
        Dim dwOutBuffSize As Integer = CInt(struResult.dwSize)
        struResult.init()
        ' Every branch that clears Loopre first stops the session itself, so each way out of the
        ' loop stops the session exactly once.
        While Loopre
            iStatus = CHCNetSDK.NET_DVR_GetNextRemoteConfig(lGetAcsEvent, struResult, dwOutBuffSize)
            Select Case iStatus
                Case CHCNetSDK.NET_SDK_GET_NEXT_STATUS_SUCCESS
                    ' An exception while saving clears Loopre, which stops the remote
                    ' configuration and ends the loop after this record.
                    ProcessAcsEvent(struResult, Loopre)
                    If Not Loopre Then CHCNetSDK.NET_DVR_StopRemoteConfig(lGetAcsEvent)
                ' No record is ready yet; waiting 200 ms before polling again keeps the loop from
                ' spinning.
                Case CHCNetSDK.NET_SDK_GET_NEXT_STATUS_NEED_WAIT
                    System.Threading.Thread.Sleep(200)
                Case CHCNetSDK.NET_SDK_GET_NEXT_STATUS_FAILED
                    CHCNetSDK.NET_DVR_StopRemoteConfig(lGetAcsEvent)
                    Main.WriteText_To_Listbox(Machine.IP_ + "-->C_GetPicture|GETEVEN_ : NET_SDK_GET_NEXT_STATUS_FAILED" + CHCNetSDK.NET_DVR_GetLastError.ToString + "")
                    Loopre = False
                ' FINISH is the normal end after the last event in the window.
                Case CHCNetSDK.NET_SDK_GET_NEXT_STATUS_FINISH
                    CHCNetSDK.NET_DVR_StopRemoteConfig(lGetAcsEvent)
                    Loopre = False
                Case Else
                    CHCNetSDK.NET_DVR_StopRemoteConfig(lGetAcsEvent)
                    Main.WriteText_To_Listbox(Machine.IP_ + "-->C_GetPicture|GETEVEN_ : NET_SDK_GET_NEXT_STATUS_UNKOWN" + CHCNetSDK.NET_DVR_GetLastError.ToString + "")
                    Loopre = False
            End Select

        End While
        Marshal.FreeHGlobal(lpCond)
    End Sub
    ''' <summary>
    ''' Saves the record only when it carries picture data; a zero dwPicDataLen or a null pPicData
    ''' means the record is ignored. A 25 ms pause follows each save. flag is cleared only by
    ''' exceptions that escape SavePictureToLocal's own handlers, such as an event time the DateTime
    ''' constructor rejects or a failed copy from pPicData.
    ''' </summary>
    Private Sub ProcessAcsEvent(ByRef struCFG As CHCNetSDK.NET_DVR_ACS_EVENT_CFG, ByRef flag As Boolean)
        Try
            If struCFG.dwPicDataLen <> 0 Then

                Dim Tmp(struCFG.dwPicDataLen - 1) As Byte
                If struCFG.pPicData = Nothing Then
                    Exit Sub
                End If
                SavePictureToLocal(struCFG, "AcsEventPicture")
                System.Threading.Thread.Sleep(25)
            End If

        Catch
            Main.WriteText_To_Listbox(Machine.IP_ + "-->C_GetPicture|ProcessAcsEvent : AddAcsEventToList Failed ")
            flag = False
        End Try
    End Sub
    ''' <summary>
    ''' Writes the picture to the base folder under VisibleLightPic as MachID_yyyy-MM-dd HHmmss.bmp
    ''' and then inserts a matching row. Returns 1 when the picture is longer than 10 bytes, whether
    ''' or not a new file was written. Returns 0 in every other case, including PictureType
    ''' ThermalData, which does nothing.
    ''' </summary>
    Private Function SavePictureToLocal(ByRef AcsEventCfg As CHCNetSDK.NET_DVR_ACS_EVENT_CFG, ByVal PictureType As String) As Integer
        Dim DataLen As Integer = 0
        Dim tmpBuffer As Byte() = New Byte(9) {}
        Dim CurrTemperature As String = ""
        Dim MaskWear As String = ""
        Dim temperature As String = ""
        Dim PictureArrayData As Byte() = Nothing, strTime As String = ""
        Dim T_Time = New DateTime(AcsEventCfg.struTime.dwYear, AcsEventCfg.struTime.dwMonth, AcsEventCfg.struTime.dwDay, AcsEventCfg.struTime.dwHour, AcsEventCfg.struTime.dwMinute, AcsEventCfg.struTime.dwSecond)
        path_temperature = FilePath_temperature
        ' The temperature is stored as text formatted with the current culture.
        temperature = AcsEventCfg.struAcsEventInfo.fCurrTemperature.ToString
        ' byMask values 0 to 3 map to a label; any other value leaves MaskWear empty.
        If AcsEventCfg.struAcsEventInfo.byMask = 2 Then
            MaskWear = "Without Mask "
        ElseIf AcsEventCfg.struAcsEventInfo.byMask = 3 Then
            MaskWear = "With Mask "
        ElseIf AcsEventCfg.struAcsEventInfo.byMask = 1 OrElse AcsEventCfg.struAcsEventInfo.byMask = 0 Then
            MaskWear = "Unknow Behavior "
        End If
        Select Case PictureType
            Case "AcsEventPicture"
                tmpBuffer = New Byte(AcsEventCfg.dwPicDataLen - 1) {}

                If AcsEventCfg.dwPicDataLen > 0 AndAlso AcsEventCfg.pPicData <> Nothing Then
                    Marshal.Copy(AcsEventCfg.pPicData, tmpBuffer, 0, CInt(AcsEventCfg.dwPicDataLen))
                End If
                DataLen = CInt(AcsEventCfg.dwPicDataLen)
                ' Pictures of 10 bytes or fewer are not saved. For example, a dwPicDataLen of 8
                ' gives an 8-byte buffer, and the method returns 0.
                If DataLen > 0 AndAlso tmpBuffer.Length > 10 Then
                    ' The name has one-second resolution. A second event from the same machine
                    ' within the same second finds the file already present, so it is neither
                    ' written nor inserted.
                    temperatureFile = Machine.MachID + "_" + T_Time.ToString("yyyy-MM-dd HHmmss") + ".bmp"
                    path_temperatureFile = path_temperature + "\VisibleLightPic\" + temperatureFile
                    If Not File.Exists(path_temperatureFile) Then
                        Dim pictureByte As Byte() = New Byte(DataLen - 1) {}
                        Marshal.Copy(AcsEventCfg.pPicData, pictureByte, 0, DataLen)
                        PictureArrayData = pictureByte
                        Try
                            ' OpenOrCreate creates the file here, since its absence was just
                            ' checked. A write error is only logged, and the row is still inserted
                            ' with the file name.
                            Using fs As FileStream = New FileStream(path_temperatureFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                                fs.Write(pictureByte, 0, DataLen)
                                fs.Flush()
                                fs.Close()
                            End Using
                        Catch ex As Exception
                            Main.WriteText_To_Listbox(Machine.IP_ + "-->C_GetPicture|AcsEventPicture :" + ex.Message)
                        End Try
                        Try
                            ' An insert error is logged and the picture removed, so a later
                            ' download of the window handles the event again; the method still
                            ' returns 1.
                            Insert_DB(AcsEventCfg.struAcsEventInfo.dwEmployeeNo, T_Time.ToString("yyyy-MM-dd HH:mm:ss"), temperature, "", MaskWear, temperatureFile, PictureArrayData)
                        Catch exs As Exception
                            Main.WriteText_To_Listbox(Machine.IP_ + "-->C_GetPicture|Insert_DB :" + exs.Message)
                            File.Delete(path_temperatureFile)
                        End Try
                    End If
                    Return 1
                End If
            Case "ThermalData"

        End Select
        Return 0
    End Function
    ''' <summary>
    ''' Inserts one temperature row unless a row with the same MachID, TimeInout and LogName already
    ''' exists, so downloading a window again adds no duplicates. Errors from opening the connection
    ''' or executing the command reach the caller after the connection has been closed.
    ''' </summary>
    Public Sub Insert_DB(ByVal EnrollNumber As String, ByVal T_Timeinout As String, ByVal CurrTemperature As String, ByVal workcode As String, ByVal MaskWear As String, ByVal File_ As String, ByVal tmpPic As Byte())
        Dim strIn As String = "(@MachID,@TimeInout,@LogName,@PersonCardID,@Temperature,@TemperaturePic,@Mask)"

        Dim sqlStr = "INSERT into ZFM_Temperature(MachID,TimeInout,LogName,PersonCardID,Temperature,TemperaturePic,Mask)  " +
               "SELECT  MachID,TimeInout,LogName,PersonCardID,Temperature,TemperaturePic,Mask FROM  (" +
                 " select * from (values " + strIn + ") as em (MachID,TimeInout,LogName,PersonCardID,Temperature,TemperaturePic,Mask)" +
             ") as b WHERE not exists (select * from ZFM_Temperature where ZFM_Temperature.LogName=b.LogName and " +
             " ZFM_Temperature.TimeInout=b.TimeInout and " +
             " ZFM_Temperature.MachID=b.MachID ) " +
             "order by b.TimeInout"
        Dim cConn As SqlConnection = New SqlConnection(sqlcon)
        Try
            cConn.Open()
            Dim cmd As SqlCommand = New SqlCommand(sqlStr, cConn)
            cmd.Parameters.AddWithValue("@MachID", Machine.MachID)
            ' TimeInout is bound as the yyyy-MM-dd HH:mm:ss text built by the caller.
            cmd.Parameters.AddWithValue("@TimeInout", T_Timeinout)
            ' SavePictureToLocal passes an empty workcode, so for its rows the duplicate check
            ' comes down to machine and time.
            cmd.Parameters.AddWithValue("@LogName", workcode.Trim)
            ' The event's employee number is stored as PersonCardID.
            cmd.Parameters.AddWithValue("@PersonCardID", EnrollNumber)
            cmd.Parameters.AddWithValue("@Temperature", CurrTemperature)
            cmd.Parameters.AddWithValue("@TemperaturePic", File_)
            cmd.Parameters.AddWithValue("@Mask", MaskWear)
            cmd.ExecuteNonQuery()
        Finally
            cConn.Close()
        End Try
    End Sub

End Class
