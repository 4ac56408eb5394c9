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
        Dim xx As Short = 0
        Select Case (PicQua)
            Case "average"
                xx = 2
            Case "better"
                xx = 1
            Case "best"
                xx = 0
            Case Else
                xx = 2
        End Select
        Return xx
    End Function

    Public Sub getFace()
        Dim Picfarm As New CHCNetSDK.NET_DVR_JPEGPARA
        Dim picquality As Short = PicQualityMap("best")
        Picfarm.wPicSize = 0
        Dim dwAlarmSubType As Integer = 0
        ' The directory must exist before the SDK writes the file.
        If Not (Directory.Exists(tmpPicPath)) Then
            Directory.CreateDirectory(tmpPicPath)
        End If
        Dim PicFileName = tmpPicPath & "\" & IP.Replace(".", "") & ".jpg"
        ' ANSI copy for the native call, freed once the call returns.
        Dim unManagedFilename1 As IntPtr = System.Runtime.InteropServices.Marshal.StringToHGlobalAnsi(PicFileName)
        If CHCNetSDK.NET_DVR_CaptureJPEGPicture(m_lServerID, dwAlarmSubType, Picfarm, unManagedFilename1) Then
            Main.WriteText_To_Listbox(IP & "-->C_TakePic|getFace:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & "  Capture success")
        Else
            Main.WriteText_To_Listbox(IP & "-->C_TakePic|getFace:" & Format(Now, "dd-MMM-yyy HH:mm ") & " " & IP & "   capture Fail")
        End If
        System.Runtime.InteropServices.Marshal.FreeHGlobal(unManagedFilename1)
    End Sub

End Class
