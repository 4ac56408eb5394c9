Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The main window: it reads ConfigBosch.cfg, loads the database settings, starts the EHome
''' server, the command poller and the HTTP listener for the web front-end, and shows the log.
''' </summary>
Public Class Mainserver
    Public Ehome As C_ServiceHK
    Public IP_server As String = ""
    Public Port_server As String = ""
    Public IP_Cloud As String = ""
    Public EhomeKey As String = ""
    Public HttpPort As Integer
    Private Listener As TcpListener
    ''' <summary>
    ''' Lines kept in each log list.
    ''' </summary>
    Private Const MaxLogLines As Integer = 2000

    Private Sub Mainserver_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        WriteText_To_Listbox("Start : " & Now.ToString("dd-MM-yyyy HH:mm:ss"))
        If Environment.GetEnvironmentVariable("LINE_NOTIFY_URL") <> "" Then LineNotifyURL = Environment.GetEnvironmentVariable("LINE_NOTIFY_URL")
        If Not ConnectDatabase() Then
            frmConfigBosch.ShowDialog(Me)
            Return
        End If
        cExecute = New connExecute(0)
        getIPfromDB()
        Service_LineNotifyPlus.LoadMemLine()
        Service_LineNotifyPlus.LoadMemLineMachine()
        Ehome = New C_ServiceHK(Me)
        Ehome.ck_manchineEhome = New C_MachineEHome(Me)
        Ehome.IP_server = IP_server
        Ehome.Port_server = Port_server
        Ehome.IP_Cloud = IP_Cloud
        Ehome.EhomeKey = EhomeKey
        Ehome.FilePath_Facehttp = FilePath_Facehttp
        Ehome.OnstartServer()
        Ehome_loadcommand.Start()
        StartListener()
    End Sub

    ''' <summary>
    ''' Builds the connection string from ConfigBosch.cfg, read the way frmConfigBosch reads it, and
    ''' takes it as sqlcon once it connects. False when the file is missing or the database cannot
    ''' be reached.
    ''' </summary>
    Public Function ConnectDatabase() As Boolean
        If Not File.Exists(Application.StartupPath + "\ConfigBosch.cfg") Then
            WriteError_To_Listbox("ConfigBosch.cfg not found : " & Application.StartupPath)
            Return False
        End If
        Using cfg As New frmConfigBosch
            cfg.LoadConfig()
            TSVName = cfg.zkServer.Text
            TDBName = cfg.zkDatabase.Text
            TUID = cfg.zkUser.Text
            TPW = cfg.zkPWD.Text
        End Using
        adoConn = 1
        Dim connString As String = "server=" + TSVName + ";database=" + TDBName + ";uid=" + TUID + ";pwd=" + TPW
        Try
            Using conn As New SqlClient.SqlConnection(connString)
                conn.Open()
            End Using
            sqlcon = connString
            WriteText_To_Listbox("Connect database : " & TSVName & " " & TDBName)
            Return True
        Catch ex As Exception
            WriteError_To_Listbox("Can not connect database : " & TSVName & " " & TDBName & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' (Re)loads the database's settings into the module's globals and the EHome addresses, ports,
    ''' key and the HTTP port from ZFM_ConfigServer id=1.
    ''' </summary>
    Public Sub getIPfromDB()
        Dim db As New C_DataBase(Me)
        db.ClearConfigDataBase(TDBName, sqlcon)
        db = db.CheckDataBase(TDBName, sqlcon)
        formatpersonCode = db.formatpersonCode
        Ck_Case = db.Ck_Case
        pathPhoto = db.pathPhoto
        Ck_TigerDB = db.Ck_TigerDB
        SendLang = db.SendLang
        Ck_LineNotifyPlus = db.Ck_LineNotifyPlus
        chkLinePerson = db.chkLinePerson
        chkLineCmb = db.chkLineCmb
        chkLineMach = db.chkLineMach
        chkUnRegisPerson = db.chkUnRegisPerson
        TempOver = db.TempOver
        Ck_LineNotifyImage = db.Ck_LineNotifyImage

        FilePath_Face = If(pathPhoto = "", Application.StartupPath, pathPhoto) & "\pers\biophoto"
        FilePath_temperature = FilePath_Face & "\Temperature"
        Directory.CreateDirectory(FilePath_temperature & "\VisibleLightPic")

        Dim cn As New connExecute(0)
        Try
            Dim dr As IDataReader = cn.ExecuteReader("select IP_server,Port_server,IP_Cloud,EhomeKey,HttpPort from ZFM_ConfigServer where id=1", Nothing, CommandBehavior.Default)
            If dr.Read() Then
                IP_server = dr("IP_server") & ""
                Port_server = dr("Port_server") & ""
                IP_Cloud = dr("IP_Cloud") & ""
                EhomeKey = dr("EhomeKey") & ""
                HttpPort = CInt(Val(dr("HttpPort") & ""))
            End If
            dr.Close()
        Catch ex As Exception
            WriteError_To_Listbox("getIPfromDB : " & ex.Message)
        End Try
        cn.Close()
        If Ehome IsNot Nothing Then Ehome.EhomeKey = EhomeKey
        WriteText_To_Listbox("Config : IP_server=" & IP_server & " Port_server=" & Port_server & " IP_Cloud=" & IP_Cloud & " HttpPort=" & HttpPort & " pathPhoto=" & pathPhoto & " LINE=" & Ck_LineNotifyPlus)
    End Sub

    ''' <summary>
    ''' Runs the queued commands of each connected terminal.
    ''' </summary>
    Private Sub Ehome_loadcommand_Tick(sender As Object, e As EventArgs) Handles Ehome_loadcommand.Tick
        For Each m As C_MachineEHome In C_MachineEHome.Mem2.Values.ToList()
            If m.m_iUserID >= 0 Then
                Dim LoadComman As New C_LoadComman(Me)
                LoadComman.MachID = m.MachID
                LoadComman.ehomename = m.DeviceID_
                LoadComman.ChkcommandError()
                LoadComman.LoadcommandDT()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each connection of the web front-end goes to a new Client_Tcp on a pool thread.
    ''' </summary>
    Private Sub StartListener()
        Try
            Listener = New TcpListener(IPAddress.Parse(IP_server), HttpPort)
            Listener.Start()
            WriteText_To_Listbox("Listen getrequest : " & IP_server & ":" & HttpPort)
        Catch ex As Exception
            WriteError_To_Listbox("Listen getrequest : " & IP_server & ":" & HttpPort & " : " & ex.Message)
            Return
        End Try
        Dim t As New Thread(
            Sub()
                Try
                    Do
                        Dim sock As Socket = Listener.AcceptSocket()
                        ThreadPool.QueueUserWorkItem(Sub() ServeClient(sock))
                    Loop
                Catch ex As Exception
                End Try
            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub ServeClient(ByVal sock As Socket)
        Try
            Dim buf(4095) As Byte
            sock.ReceiveTimeout = 10000
            sock.Receive(buf)
            Dim client As New Client_Tcp(Me)
            client.mySocket = sock
            client.Analysis(buf)
        Catch ex As Exception
            WriteError_To_Listbox("getrequest : " & ex.Message)
        Finally
            sock.Close()
        End Try
    End Sub

    Private Sub Mainserver_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Ehome_loadcommand.Stop()
        If Listener IsNot Nothing Then Listener.Stop()
        If Ehome IsNot Nothing Then Ehome.EHome_Closing()
    End Sub

    Private Sub btnConfig_Click(sender As Object, e As EventArgs) Handles btnConfig.Click
        frmConfigBosch.ShowDialog(Me)
    End Sub

    Public Sub WriteText_To_Listbox(ByVal s As String)
        AddLine(lstText, s)
    End Sub

    Public Sub WriteError_To_Listbox(ByVal s As String)
        AddLine(lstError, s)
    End Sub

    ''' <summary>
    ''' Safe from any thread. The newest line is on top, so the list never scrolls (Mono's X11
    ''' scrolling waits for an event that a DoEvents on another thread may take). Each line also
    ''' goes to the console.
    ''' </summary>
    Private Sub AddLine(ByVal lst As ListBox, ByVal s As String)
        If lst.InvokeRequired Then
            lst.BeginInvoke(New Action(Of ListBox, String)(AddressOf AddLine), lst, s)
            Return
        End If
        Console.WriteLine(s.Replace(vbNullChar, ""))
        lst.Items.Insert(0, s)
        If lst.Items.Count > MaxLogLines Then lst.Items.RemoveAt(MaxLogLines)
    End Sub

    Public Sub WriteProgress(ByVal v As Integer)
        If ProgressBar1.InvokeRequired Then
            ProgressBar1.BeginInvoke(New Action(Of Integer)(AddressOf WriteProgress), v)
            Return
        End If
        ProgressBar1.Value = Math.Max(0, Math.Min(100, v))
    End Sub
End Class
