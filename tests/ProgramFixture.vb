Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The program as a user starts it: the SQL Server stand-in on a fresh database with the config
''' row, ConfigBosch.cfg beside the test runner, and Mainserver on its own UI thread. One device
''' stand-in is registered for the tests that need a terminal.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' CmsPort and HttpPort go into the config row so Mainserver listens where the device process
    ''' connects; Connection is built from SqlPort.
    ''' </summary>
    Public Const SqlPort As Integer = 14350
    Public Const CmsPort As Integer = 17660
    Public Const HttpPort As Integer = 18070
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' A fresh GUID per fixture keeps the database file and photo folder apart from any earlier
    ''' run.
    ''' </summary>
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "sellavex-tests-" & Guid.NewGuid.ToString("N"))
    Public Main As Mainserver
    Public Device As StandInProcess
    Private SqlServer As Process

    Public Sub New()
        Directory.CreateDirectory(Work)
        ' The process gets its port, the database file inside Work, and the schema script; Exec
        ' below needs WaitPort to succeed first.
        SqlServer = StartProgram("stubs/sqlserver/bin/SqlServerStandIn.exe", SqlPort & " " & Work & "/db.sqlite " & Root & "/db/SellaVex.sql")
        WaitPort(SqlPort)
        ' @p0, @p1 and @p2 take the three trailing arguments in order; StartTests expects these
        ' values on Main.
        Exec("insert into ZFM_ConfigServer(id,Path_server,SendLang,IP_server,Port_server,IP_Cloud,EhomeKey,HttpPort,TempOver) values(1,@p0,'E','127.0.0.1',@p1,'127.0.0.1','',@p2,'37.5')", Work & "/photo", CmsPort, HttpPort)
        WriteConfig("127.0.0.1," & SqlPort, "sa", "secret")
        ' The handler is attached right after the form is created and before Application.Run, so
        ' Shown cannot fire unseen.
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 Main = New Mainserver()
                                 AddHandler Main.Shown, Sub() shown.Set()
                                 Application.Run(Main)
                             End Sub)
        ' A background thread cannot keep the test process alive if the message loop never ends.
        ui.IsBackground = True
        ui.Start()
        If Not shown.WaitOne(60000) Then Throw New TimeoutException("Mainserver did not start")
        Device = StandInProcess.Device("DEV01", "DS0000000001", 18191)
        ' The device uses its own HTTP port 18191, not HttpPort; this waits up to 30 seconds for
        ' "DEV01" to appear in C_MachineEHome.Mem2.
        WaitFor(Function() C_MachineEHome.Mem2.ContainsKey("DEV01"), "DEV01 registers")
    End Sub

    ''' <summary>
    ''' ConfigBosch.cfg as frmConfigBosch's Save writes it.
    ''' </summary>
    Public Shared Sub WriteConfig(server As String, user As String, password As String)
        ' Lines in order: "1", server, database name, then user and password, each as "#" plus
        ' encrypted text.
        Dim crypt As New MyCrypt
        File.WriteAllLines(Path.Combine(Application.StartupPath, "ConfigBosch.cfg"),
                           {"1", server, "SellaVex", "#" & crypt.Encrypt(user), "#" & crypt.Encrypt(password)})
    End Sub

    Public Shared Function StartProgram(exe As String, args As String) As Process
        Dim psi As New ProcessStartInfo("mono", Path.Combine(Root, exe) & " " & args)
        psi.UseShellExecute = False
        ' Stdin and stdout are redirected so StandInProcess can type commands and capture what is
        ' printed.
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        Return Process.Start(psi)
    End Function

    Public Shared Sub WaitPort(port As Integer)
        ' A port is ready once a TCP connect succeeds; any exception counts as not yet.
        WaitFor(Function()
                    Try
                        Using c As New TcpClient("127.0.0.1", port)
                        End Using
                        Return True
                    Catch
                        Return False
                    End Try
                End Function, "port " & port)
    End Sub

    Public Shared Sub WaitFor(cond As Func(Of Boolean), what As String, Optional seconds As Integer = 30)
        ' Polls every 200 ms and checks cond before the deadline, so cond runs at least once; 30
        ' seconds gives about 150 checks.
        Dim until As Date = Now.AddSeconds(seconds)
        While Not cond()
            If Now > until Then Throw New TimeoutException("waited for " & what)
            Thread.Sleep(200)
        End While
    End Sub

    Public Shared Function Query(sql As String, ParamArray values() As Object) As DataTable
        Using cn As New SqlConnection(Connection), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    Public Shared Sub Exec(sql As String, ParamArray values() As Object)
        Query(sql, values)
    End Sub

    Public Shared ReadOnly Property Connection As String
        Get
            ' Independent of ConfigBosch.cfg, so Query still works while a test has written a
            ' wrong server into that file.
            Return "server=127.0.0.1," & SqlPort & ";database=SellaVex;uid=sa;pwd=secret"
        End Get
    End Property

    Private Shared Function FindRoot() As String
        ' Walks up from the runner's directory; TrimEnd makes GetDirectoryName return the parent
        ' rather than the same folder.
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "db", "SellaVex.sql"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Main.Close runs through Invoke because the form belongs to its UI thread; the database
        ' process is stopped last.
        Device.Dispose()
        Main.Invoke(New MethodInvoker(AddressOf Main.Close))
        SqlServer.Kill()
    End Sub
End Class

''' <summary>
''' A stand-in program with its console: what it prints is kept, and a device takes enrol, swipe
''' and list typed on it.
''' </summary>
Public Class StandInProcess
    Implements IDisposable
    Private ReadOnly P As Process
    ''' <summary>
    ''' Output is appended on the reading thread and read on test threads, hence the lock around
    ''' every access.
    ''' </summary>
    Private ReadOnly Output As New Text.StringBuilder

    Public Sub New(exe As String, args As String)
        P = ProgramFixture.StartProgram(exe, args)
        AddHandler P.OutputDataReceived, Sub(s, e)
                                             SyncLock Output
                                                 Output.AppendLine(e.Data)
                                             End SyncLock
                                         End Sub
        P.BeginOutputReadLine()
    End Sub

    Public Shared Function Device(id As String, serial As String, httpPort As Integer) As StandInProcess
        Return New StandInProcess("stubs/device/bin/Device.exe", "--id " & id & " --serial " & serial & " --cms 127.0.0.1:" & ProgramFixture.CmsPort & " --http 127.0.0.1:" & httpPort)
    End Function

    Public ReadOnly Property Printed As String
        Get
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Types a console command and returns what the program printed for it.
    ''' </summary>
    Public Function Send(line As String) As String
        ' Returns only text printed after the command within 700 ms; anything later stays in
        ' Printed but is not returned here.
        Dim start As Integer = Printed.Length
        P.StandardInput.WriteLine(line)
        Thread.Sleep(700)
        Return Printed.Substring(start)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not P.HasExited Then P.Kill()
        P.WaitForExit()
    End Sub
End Class

''' <summary>
''' xUnit creates one ProgramFixture for every class marked Collection("program") and disposes it
''' after they all finish.
''' </summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
