Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices

Public Class C_EventLog

    ''' <summary>
    ''' Text buffers of pre-built SQL row tuples: Save_attLog sends sb to ZFP_TimeInOut and
    ''' Save_Evenlog sends sb_Evenlog to ZFP_Evenlog. Each must hold comma-separated parenthesised
    ''' rows in the column order those statements name.
    ''' </summary>
    Dim sb, sb_Evenlog As System.Text.StringBuilder
    Dim EnrollNumber As String
    Dim workcode As String
    ''' <summary>
    ''' Nothing in this class changes this value, so every attendance row written by
    ''' ProcessEhomeAlarmACS carries VerifyMode 0.
    ''' </summary>
    Dim verifymode As Integer = 0
    ''' <summary>
    ''' Integers are assigned to this String, so the mode reaches the database as text. 6 means the
    ''' device label was missing or not one of the six known labels.
    ''' </summary>
    Dim status As String = "" 'InOutMode 0:ทำงาน 1:ออกงาน  2:พักเบรก 3เลิกพักเบรก 4:ทำงานล่วงเวลา 5:เลิกล่วงเวลา 
    Dim CountAtLog As Integer = 0
    Dim T_Timeinout, T_TimeinoutNoSecound As String
    Dim strTemperature As String = ""
    Dim ckEventLog As New Hashtable
    ''' <summary>
    ''' Save_Evenlog expects this as "yyyy-MM-dd HH:mm:ss" and splits it by position. The empty
    ''' default has no time part and makes that split fail.
    ''' </summary>
    Dim ckEvenlogTime As String = ""
    Dim ckLogTimeinout As New Hashtable
    Dim EmployeeID As String
    Dim Main As Mainserver
    Dim Machine As C_MachineEHome
    Dim ehomeService As C_ServiceHK
    ''' <summary>
    ''' Set only in the picture branch of ProcessEhomeAlarmACS. Because it is a field, a call
    ''' without a picture URL keeps whatever an earlier call left here.
    ''' </summary>
    Dim path_temperatureFile As String
    Dim TemperaturePic As String
    Dim sql As String
    Dim MaskWear As String = ""

    ''' <summary>
    ''' Handles one access-control alarm from the device service. It reads the unmanaged ANSI XML
    ''' buffer of dwXmlLen bytes and resolves the sending machine. It then writes an event-log row
    ''' for every event from a valid machine, plus an attendance row for passing verifications. When
    ''' a picture URL is present it files the photo and records photo and temperature rows. When
    ''' notifications are enabled it also forwards person, machine and image alerts. Every failure
    ''' is caught and written to the error list.
    ''' </summary>
    Public Sub ProcessEhomeAlarmACS(pXml As IntPtr, dwXmlLen As UInteger, TypeMap_ As TypeMapEhome, XMain As Mainserver, ehomeService As C_ServiceHK)
        Me.Main = XMain
        Me.ehomeService = ehomeService
        Machine = Nothing
        Try
            ' Reset on each call so a picture name from the previous event is not reused in
            ' notifications when this event has no picture.
            TemperaturePic = ""
            Dim strXmlContent As String

            'get XML package
            strXmlContent = Marshal.PtrToStringAnsi(pXml, CInt(dwXmlLen))
            Dim xml As XElement


            xml = XElement.Parse(strXmlContent)


            'get XML node 
            Dim MajorType_ As Integer
            Dim MinorType_ As Integer
            ' The hex prefix is rewritten to VB's &H form so the implicit String-to-Integer
            ' conversion accepts it. For example, "0x4B" becomes "&H4B", which is 75.
            MajorType_ = xml.Descendants("MajorType").Value.Replace("0x", "&H")
            MinorType_ = xml.Descendants("MinorType").Value.Replace("0x", "&H")
            ' The device ID is trimmed and stripped of trailing NUL characters before lookup. An
            ' invalid machine ends the call before any database write or list output.
            Machine = XMain.Ehome.ck_manchineEhome.ckEhome(Trim(xml.Descendants("DeviceID").Value).TrimEnd(vbNullChar))

            If Not Machine.IsValidate Then
                Exit Sub
            End If
            EnrollNumber = Trim(xml.Descendants("employeeNoString").Value).TrimEnd(vbNullChar)

            ' The name string returned here drives every later decision: list filtering, the
            ' attendance-row test and the LogName column.
            workcode = TypeMap_.ProcessMinorType(MajorType_, MinorType_)
            'เวลาเข้าออกทำงาน
            T_Timeinout = xml.Descendants("Time").Value.TrimEnd(vbNullChar)
            Dim MDStime As Date = Date.Parse(T_Timeinout, ModulClass.cien)
            ' With seconds off, 08:15:42 is stored as 08:15:00. Only the attendance row uses this
            ' value; the event, photo and temperature rows use the raw device time string.
            If Not UseSecound Then
                T_TimeinoutNoSecound = MDStime.ToString("yyyy-MM-dd HH:mm:00", ModulClass.cien)
            Else
                T_TimeinoutNoSecound = MDStime.ToString("yyyy-MM-dd HH:mm:ss", ModulClass.cien)
            End If

            Try
                ' The label is compared lowercase after trimming, so "Check In" and "CHECK IN "
                ' both give 0.
                If Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar).ToLower = "check in" Then
                    status = 0
                ElseIf Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar).ToLower = "check out" Then
                    status = 1
                ElseIf Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar).ToLower = "break in" Then
                    status = 2
                ElseIf Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar).ToLower = "break out" Then
                    status = 3
                ElseIf Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar).ToLower = "overtime in" Then
                    status = 4
                ElseIf Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar).ToLower = "overtime out" Then
                    status = 5
                Else
                    status = 6
                End If
            Catch ex As Exception
                status = 6
            End Try


            Try
                strTemperature = Trim(xml.Descendants("currTemperature").Value).TrimEnd(vbNullChar)
            Catch ex As Exception
                strTemperature = ""
            End Try


            ' Events whose codes chkWorkCode lists, such as door or network events, are kept off
            ' the list. The temperature suffix is added only when Val reads a positive number, and
            ' Val("") is 0.
            If chkWorkCode(workcode.Trim & "") = False Then
                If Val(strTemperature & "") > 0 Then
                    XMain.WriteText_To_Listbox(Machine.DeviceID_ & "=" & xml.Descendants("Time").Value.TrimEnd(vbNullChar) & "  " & workcode & "  " & EnrollNumber & "  " & Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar) & "  อุณหภูมิ : " & strTemperature)
                Else
                    XMain.WriteText_To_Listbox(Machine.DeviceID_ & "=" & xml.Descendants("Time").Value.TrimEnd(vbNullChar) & "  " & workcode & "  " & EnrollNumber & "  " & Trim(xml.Descendants("label").Value).TrimEnd(vbNullChar))
                End If
            End If
            Dim conn As SqlConnection
            Dim cmd As SqlCommand
            conn = New SqlConnection(sqlcon)
            conn.Open()
            ' An attendance row needs a non-empty enroll number and one of the six passing or card
            ' codes. Other events reach only ZFP_Evenlog.
            If Trim(EnrollNumber & "") <> "" And (workcode.Trim = "FACE_VERIFY_PASS" Or workcode.Trim = "MINOR_FACE_VERIFY_PASS" Or workcode.Trim = "COMBINED_VERIFY_PASS" Or workcode.Trim = "FINGERPRINT_COMPARE_PASS" Or workcode.Trim = "LEGAL_CARD_PASS" Or workcode.Trim = "CARD_INVALID_PERIOD") Then
                sqlStr = "insert into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature) values(@PersonCardID,@MachID,@TimeInout,@InOutMode,@VerifyMode,@WorkCode,@Temperature)"
                cmd = New SqlCommand(sqlStr, conn)
                cmd.Parameters.AddWithValue("@PersonCardID", EnrollNumber & "")
                cmd.Parameters.AddWithValue("@MachID", Machine.MachID & "")
                cmd.Parameters.AddWithValue("@TimeInout", T_TimeinoutNoSecound & "")
                cmd.Parameters.AddWithValue("@InOutMode", status & "")
                cmd.Parameters.AddWithValue("@VerifyMode", verifymode)
                cmd.Parameters.AddWithValue("@WorkCode", workcode.Trim)
                cmd.Parameters.AddWithValue("@Temperature", strTemperature & "")
                ' This raises the provider's default timeout, normally 30 seconds, to 180. A value
                ' already above 60 is left alone.
                If cmd.CommandTimeout <= 60 Then cmd.CommandTimeout = 180
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Main.WriteError_To_Listbox(Machine.DeviceID_ + "-->C_EventLog|ZFP_TimeInOut :" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message)
                End Try
            End If

            ' This row is written for every event from a valid machine, whatever its code, and
            ' shares the connection opened above. A failed insert is only logged, so the later
            ' steps still run.
            sqlStr = "insert into ZFP_Evenlog(MachID,TimeInout,LogName,PersonCardID) values(@MachID,@TimeInout,@LogName,@PersonCardID)"
            Dim cmdevent As SqlCommand = New SqlCommand(sqlStr, conn)
            cmdevent.Parameters.AddWithValue("@MachID", Machine.MachID & "")
            cmdevent.Parameters.AddWithValue("@TimeInout", T_Timeinout & "")
            cmdevent.Parameters.AddWithValue("@LogName", workcode.Trim)
            cmdevent.Parameters.AddWithValue("@PersonCardID", EnrollNumber & "")
            If cmdevent.CommandTimeout <= 60 Then cmdevent.CommandTimeout = 180
            Try
                cmdevent.ExecuteNonQuery()
            Catch ex As Exception
                Main.WriteError_To_Listbox(Machine.DeviceID_ + "-->C_EventLog|ZFP_Evenlog :" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message)
            End Try
            conn.Close()

            ' The picture step runs only when the device supplied a picture URL. Errors anywhere
            ' in it are caught below and shown on the normal list, not the error list.
            If Trim(xml.Descendants("PicDataUrl").Value).TrimEnd(vbNullChar) <> "" Then
                Dim strpath As String = "/kms/services/rest/dataInfoService/downloadFile?id="
                Dim strpath1 As String = "/pic"
                Try

                    Dim Link_FileName As String = Trim(xml.Descendants("PicDataUrl").Value).TrimEnd(vbNullChar)
                    ' Two URL forms are reduced to a bare file name. A download link keeps
                    ' everything after "id=". A "/pic" path loses its first five characters, so
                    ' "/pic/abc.jpg" becomes "abc.jpg".
                    If Link_FileName.Contains(strpath) Then
                        Link_FileName = Link_FileName.Substring(Link_FileName.IndexOf("id=") + 3)
                    ElseIf Link_FileName.Contains(strpath1) Then
                        Link_FileName = Link_FileName.Substring(5, Link_FileName.Length - 5)
                    End If

                    ' An empty employee number becomes "0" so the renamed file and the photo row
                    ' still get a person part.
                    Dim EnrollNumber_ As String = "0"

                    If Trim(xml.Descendants("employeeNoString").Value).TrimEnd(vbNullChar) & "" = "" Then
                        EnrollNumber_ = "0"
                    Else
                        EnrollNumber_ = Trim(xml.Descendants("employeeNoString").Value).TrimEnd(vbNullChar) & ""
                    End If

                    Dim fpath_ As String = Application.StartupPath & "\tmpStorage"
                    ' The final name is the device time as yyyyMMdd_HHmmss, then the enroll number
                    ' and the machine serial. A person 1001 at 08:15:42 gives
                    ' "<date>_081542_1001_<SN>.jpg".
                    TemperaturePic = CDate(T_Timeinout).ToString("yyyyMMdd_HHmmss") + "_" & EnrollNumber_ + "_" + Machine.SN + ".jpg"

                    path_temperatureFile = ModulClass.FilePath_Face & "\Temperature\VisibleLightPic"


                    ' Both checks resolve the name against their folder and reject names such as
                    ' "..\x.jpg" whose full path leaves it. The file must also already exist in
                    ' tmpStorage.
                    If IsInsideFolder(fpath_, Link_FileName) AndAlso IsInsideFolder(path_temperatureFile, Link_FileName) AndAlso File.Exists(fpath_ & "\" & Link_FileName) Then
                        ' The move and rename are tried as a pair and any failure is ignored. The
                        ' photo and temperature rows below are still written with the planned
                        ' name.
                        Try
                            File.Move(fpath_ & "\" & Link_FileName, path_temperatureFile & "\" & Link_FileName)
                            My.Computer.FileSystem.RenameFile(path_temperatureFile & "\" & Link_FileName, TemperaturePic)
                        Catch ex As Exception

                        End Try


                        If Trim(xml.Descendants("employeeNoString").Value).TrimEnd(vbNullChar) & "" = "" Then
                            EnrollNumber_ = "0"
                        Else
                            EnrollNumber_ = Trim(xml.Descendants("employeeNoString").Value).TrimEnd(vbNullChar) & ""
                        End If

                        ' The first connection was already closed, so a new one is opened for the
                        ' photo and temperature rows. It is closed only inside this branch.
                        conn = New SqlConnection(sqlcon)
                        conn.Open()
                        sqlStr = "insert into ZFP_ShowPhoto(SN,DateI,PersonCardID,PathFile,MachID) values(@SN,@DateI,@PersonCardID,@PathFile,@MachID)"
                        cmd = New SqlCommand(sqlStr, conn)
                        cmd.Parameters.AddWithValue("@SN", "" & Machine.SN)
                        cmd.Parameters.AddWithValue("@DateI", T_Timeinout & "")
                        cmd.Parameters.AddWithValue("@PersonCardID", EnrollNumber_ & "")
                        cmd.Parameters.AddWithValue("@PathFile", TemperaturePic & "")
                        cmd.Parameters.AddWithValue("@MachID", Machine.MachID & "")
                        If cmd.CommandTimeout <= 60 Then cmd.CommandTimeout = 180
                        Try
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            Main.WriteError_To_Listbox(Machine.DeviceID_ + "-->C_EventLog|ZFP_ShowPhoto :" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message)
                        End Try


                        ' A temperature row is written only when the device reported a reading.
                        ' The mask text accepts either the short or the long device wording, and
                        ' anything else is stored as "unknown".
                        If Trim(xml.Descendants("currTemperature").Value).TrimEnd(vbNullChar) <> "" Then
                            If Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "yes" Or Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "With Mask" Then
                                MaskWear = "With Mask"
                            ElseIf Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "no" Or Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "Without Mask" Then
                                MaskWear = "Without Mask"
                            Else
                                MaskWear = "unknown"
                            End If

                            strTemperature = Trim(xml.Descendants("currTemperature").Value).TrimEnd(vbNullChar)
                            sqlStr = "insert into ZFM_Temperature(MachID,TimeInout,LogName,PersonCardID,Temperature,TemperaturePic,Mask) values(@MachID,@TimeInout,@LogName,@PersonCardID,@Temperature,@TemperaturePic,@Mask)"
                            cmd = New SqlCommand(sqlStr, conn)
                            cmd.Parameters.AddWithValue("@MachID", Machine.MachID & "")
                            cmd.Parameters.AddWithValue("@TimeInout", T_Timeinout & "")
                            cmd.Parameters.AddWithValue("@LogName", workcode.Trim)
                            cmd.Parameters.AddWithValue("@PersonCardID", EnrollNumber_ & "")
                            cmd.Parameters.AddWithValue("@Temperature", strTemperature & "")
                            cmd.Parameters.AddWithValue("@TemperaturePic", TemperaturePic & "")
                            cmd.Parameters.AddWithValue("@Mask", MaskWear & "")
                            If cmd.CommandTimeout <= 60 Then cmd.CommandTimeout = 180
                            Try
                                cmd.ExecuteNonQuery()
                            Catch ex As Exception
                                Main.WriteError_To_Listbox(Machine.DeviceID_ + "-->C_EventLog|ZFM_Temperature :" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message)
                            End Try
                        End If
                        conn.Close()
                    End If
                Catch ex As Exception

                    Main.WriteText_To_Listbox(ex.Message + " " + ex.StackTrace)

                End Try
            End If
            ' This block runs whether or not a picture was handled. It re-reads the employee
            ' number, mask and temperature from the XML rather than relying on the values set
            ' earlier.
            If ModulClass.Ck_LineNotifyPlus Then
                EnrollNumber = Trim(xml.Descendants("employeeNoString").Value).TrimEnd(vbNullChar) & ""

                If Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "yes" Or Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "With Mask" Then
                    MaskWear = "With Mask"
                ElseIf Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "no" Or Trim(xml.Descendants("mask").Value).TrimEnd(vbNullChar) = "Without Mask" Then
                    MaskWear = "Without Mask"
                Else
                    MaskWear = "unknown"
                End If

                Try
                    strTemperature = Trim(xml.Descendants("currTemperature").Value).TrimEnd(vbNullChar)
                Catch ex As Exception
                    strTemperature = ""
                End Try



                ' When no picture was handled in this call, TemperaturePic is empty. The path
                ' passed here then ends in a backslash after the folder name.
                ModulClass.Service_LineNotifyPlus.MapPerson_LineUID(EnrollNumber, MDStime, XMain, Machine.MachName, strTemperature, path_temperatureFile & "\" & TemperaturePic)
                If chkLineMach Then
                    ' The machine alert fires for a missing mask or a reading at or above
                    ' TempOver, both compared through Val. For example, "37.6" against "37.5"
                    ' sends the alert.
                    If MaskWear.Trim & "" = "Without Mask" Or Val(strTemperature.Trim & "") >= Val(TempOver & "") Then
                        ModulClass.Service_LineNotifyPlus.MapMachine_LineUID(Machine.SN, MDStime, strTemperature.Trim & "", EnrollNumber, MaskWear & "", Main)
                    End If
                End If
                Dim MDStime_ As Date = Date.Parse(T_Timeinout, ModulClass.cien)
                ' The key pairs the machine serial with the event time down to the second, such as
                ' "<SN>-<date>081542", matching the second used in the photo name.
                Dim Acc_As_sn As String = "" & Machine.SN & "-" & MDStime_.ToString("yyyyMMddHHmmss", ModulClass.cien)
                Dim fname As String = path_temperatureFile & "\" & TemperaturePic

                ' File.Exists returns False for a folder path, so the image is sent only when a
                ' named photo file is actually present.
                If System.IO.File.Exists(fname) Then
                    Dim Picture As Byte() = Nothing
                    Picture = System.IO.File.ReadAllBytes(fname)
                    If chkLineMach Then
                        ModulClass.Service_LineNotifyPlus.SendImageByMachine(Machine.SN, MDStime_, Picture, Acc_As_sn, Main)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Machine can still be Nothing if the XML or the lookup failed, so the device prefix
            ' falls back to empty.
            Main.WriteError_To_Listbox(If(Machine Is Nothing, "", Machine.DeviceID_) + "-->C_EventLog|ProcessEhomeAlarmACS :" & Format(Now(), "dd-MMM-yyy HH:mm ") & ex.Message + "|" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Sends all rows in sb in one statement. The row constructor has eight columns, and
    ''' ID_TimeInout is used only to order the insert. Rows whose PersonCardID, TimeInout and MachID
    ''' already exist are skipped, and failures are ignored. Neither save function assigns its
    ''' result, so both return False.
    ''' </summary>
    Function Save_attLog() As Boolean
        Dim strSQL As String
        If sb.ToString.Length <> 0 Then
            Dim myConnection_i As New SqlConnection(sqlcon)
            Dim command_i As SqlCommand

            myConnection_i.Open()
            Try
                strSQL = "INSERT into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature) " +
                      " SELECT  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode,Temperature FROM " +
                      " ( select * from (values " + sb.ToString + ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode,Temperature )) as b " +
                       "WHERE not exists (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and  ZFP_TimeInOut.TimeInout=b.TimeInout and  ZFP_TimeInOut.MachID=b.MachID ) " +
                      "order by b.ID_TimeInout"
                command_i = New SqlCommand(strSQL, myConnection_i)
                command_i.ExecuteNonQuery()
            Catch ex As Exception

            End Try


            myConnection_i.Close()
        End If
    End Function

    ''' <summary>
    ''' Inserts the sb_Evenlog rows and skips any whose LogName, TimeInout and MachID already exist.
    ''' It then records ckEvenlogTime on the machine as its last event time.
    ''' </summary>
    Function Save_Evenlog() As Boolean
        Dim strSQL As String

        If sb_Evenlog.ToString.Length <> 0 Then
            Dim myConnection_i As New SqlConnection(sqlcon)
            Dim command_i As SqlCommand

            myConnection_i.Open()
            Try
                strSQL = "INSERT into ZFP_Evenlog(MachID,TimeInout,LogName,PersonCardID) " +
                      " SELECT  MachID,TimeInout,LogName,PersonCardID FROM " +
                      " ( select * from (values " + sb_Evenlog.ToString + ") as em (MachID,TimeInout,LogName,PersonCardID)) as b " +
                       "WHERE not exists (select * from ZFP_Evenlog where ZFP_Evenlog.LogName=b.LogName and  ZFP_Evenlog.TimeInout=b.TimeInout and  ZFP_Evenlog.MachID=b.MachID ) " +
                      "order by b.TimeInout"
                command_i = New SqlCommand(strSQL, myConnection_i)
                command_i.ExecuteNonQuery()



            Catch ex As Exception

            End Try

            ' This runs even when the insert failed, because the exception above is swallowed. The
            ' date and time parts are converted implicitly from text, so "yyyy-MM-dd HH:mm:ss" is
            ' required.
            Dim DATEtime_ As String() = ckEvenlogTime.Split(" ")
            Dim dateLast As String() = DATEtime_(0).Split("-")
            Dim TimeLast As String() = DATEtime_(1).Split(":")
            Machine.LastTimeEvenlog = New DateTime(dateLast(0), dateLast(1), dateLast(2), TimeLast(0), TimeLast(1), TimeLast(2))


            myConnection_i.Close()
        End If
    End Function

    ''' <summary>
    ''' GetFullPath resolves ".." segments before the prefix test. The base gets exactly one
    ''' trailing separator, so a folder "tmp" does not match a sibling "tmpX". The comparison
    ''' ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(baseFolder As String, fileName As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(baseFolder & "\").TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(baseFolder & "\" & fileName)
        Return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns True when the trimmed code is one of the listed door, network, device and failure
    ''' codes, or equals DOOR_OPEN_OR_DORMANT_FAIL. For example, "NET_BROKEN" gives True and is kept
    ''' off the list, while "FACE_VERIFY_PASS" gives False and is shown. Repeated names in the list
    ''' change nothing.
    ''' </summary>
    Function chkWorkCode(workcode As String) As Boolean
        If Not (workcode.Trim <> "LOCK_OPEN" AndAlso workcode.Trim <> "LOCK_CLOSE" AndAlso workcode.Trim <> "REMOTE_LOGIN" AndAlso workcode.Trim <> "REMOTE_ARM" AndAlso workcode.Trim <> "REMOTE_DISARM" AndAlso workcode.Trim <> "DOOR_OPEN_ABNORMAL" AndAlso
            workcode.Trim <> "DOOR_OPEN_TIMEOUT" AndAlso workcode.Trim <> "DOOR_CLOSE_NORMAL" AndAlso workcode.Trim <> "NET_BROKEN" AndAlso workcode.Trim <> "NET_RESUME" AndAlso workcode.Trim <> "REMOTE_LOGOUT" AndAlso workcode.Trim <> "REMOTE_CHECK_TIME" AndAlso
            workcode.Trim <> "ALARMOUT_ON" AndAlso workcode.Trim <> "ALARMOUT_OFF" AndAlso workcode.Trim <> "OFFLINE_ECENT_NEARLY_FULL" AndAlso workcode.Trim <> "DEV_POWER_ON" AndAlso workcode.Trim <> "MINOR_HUMAN_DETECT_FAIL" AndAlso
            workcode.Trim <> "MINOR_HUMAN_DETECT_FAIL" AndAlso workcode.Trim <> "MOD_NET_REPORT_CFG" AndAlso workcode.Trim <> "MINOR_FACE_VERIFY_FAIL" AndAlso workcode.Trim <> "REMOTE_CHECK_TIME" AndAlso workcode.Trim <> "MINOR_FACE_RECOGNIZE_FAIL" AndAlso
            workcode.Trim <> "FINGERPRINT_COMPARE_FAIL" AndAlso workcode.Trim <> "DOOR_BUTTON_PRESS" AndAlso workcode.Trim <> "DOOR_OPEN_OR_DORMANT_LINKAGE_OPEN_FAIL") OrElse workcode.Trim = "DOOR_OPEN_OR_DORMANT_FAIL" Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
