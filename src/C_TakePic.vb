Imports System.IO
Imports Newtonsoft.Json

Public Class C_TakePic
    Public tmpPicPath As String
    Public m_lServerID As Integer = 0
    Public m_dwGatawayNum As Integer = 0

    Dim Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
    End Sub

    Public MachID As Double
    Public IP As String

    ''' <summary>
    ''' Unknown names map to 2, the same as "average".
    ''' </summary>
    Private Function PicQualityMap(ByVal PicQua As String) As Short
        ' Smaller numbers mean higher quality: "best" gives 0, "better" gives 1 and "average"
        ' gives 2.
        Dim quality As Short = 0
        Select Case (PicQua)
            Case "average"
                quality = 2
            Case "better"
                quality = 1
            Case "best"
                quality = 0
            Case Else
                quality = 2
        End Select
        Return quality
    End Function

    ''' <summary>
    ''' Captures one JPEG from the device session m_lServerID into a file named after IP, then logs
    ''' success or failure through Main; tmpPicPath and IP must be set before calling.
    ''' </summary>
    Public Sub getFace()
        Dim jpegPara As New CHCNetSDK.NET_DVR_JPEGPARA
        Dim picquality As Short = PicQualityMap("best")
        jpegPara.wPicSize = 0
        Dim dwAlarmSubType As Integer = 0
        ' The directory must exist before the SDK writes the file.
        If Not (Directory.Exists(tmpPicPath)) Then
            Directory.CreateDirectory(tmpPicPath)
        End If
        Dim PicFileName = tmpPicPath & "\" & IP.Replace(".", "") & ".jpg"
        ' ANSI copy for the native call, freed once the call returns.
        Dim ptrFileName As IntPtr = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(PicFileName)
        If CHCNetSDK.NET_DVR_CaptureJPEGPicture(m_lServerID, dwAlarmSubType, jpegPara, ptrFileName) Then
            ' The log line names the address twice, once as a prefix and once after the timestamp.
            Main.WriteText_To_Listbox(IP & "-->C_TakePic|getFace:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & "  Capture success")
        Else
            Main.WriteText_To_Listbox(IP & "-->C_TakePic|getFace:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & "   capture Fail")
        End If
        ' Runs after both the success and failure branches.
        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptrFileName)
    End Sub

End Class
