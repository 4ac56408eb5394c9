' stands in for an access-control terminal: the terminal's in-memory state (users, cards, faces, events, plans, settings)

Public Class User
    Public EmployeeNo As String
    Public Name As String = ""
    Public UserType As String = "normal"
    Public Password As String = ""
    Public LocalUIRight As Boolean
    Public ValidEnable As Boolean = True
    Public BeginTime As String
    Public EndTime As String
    Public DoorRight As String = "1"
    Public PlanTemplateNo As String = "1"
    Public VerifyMode As String = ""
End Class

Public Class Card
    Public EmployeeNo As String
    Public CardNo As String
    Public CardType As String = "normalCard"
End Class

Public Class FaceLib
    Public FDID As String
    Public LibType As String
    Public Name As String
End Class

Public Class Face
    Public FDID As String
    Public FPID As String
    Public Pic As Byte()
End Class

Public Class AcsEv
    Public Serial As Integer
    Public Major As Integer
    Public Minor As Integer
    Public Time As DateTime ' device local time (Kind Unspecified)
    Public EmployeeNo As String = ""
    Public Name As String = ""
    Public CardNo As String = ""
    Public VerifyMode As String = ""
    Public Label As String = ""
    Public Temperature As String = ""
    Public Mask As String = ""
    Public Pic As Byte()
End Class

Public Module St
    Public ReadOnly Lk As New Object
    Public Users As New List(Of User)
    Public Cards As New List(Of Card)
    Public Libs As New List(Of FaceLib) From {New FaceLib With {.FDID = "1", .LibType = "blackFD", .Name = "Default"}}
    Public Faces As New List(Of Face)
    Public Events As New List(Of AcsEv)
    Public Plans As New SortedDictionary(Of String, String) ' "UserRightWeekPlanCfg/1" -> JSON as received
    Public ClockOffset As TimeSpan = TimeSpan.Zero            ' device clock minus host clock
    Public TzOffset As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(DateTime.Now)
    Public TimeZone As String = ""
    Public StorageMode As String = "cycle"
    Public CheckTime As String = ""
    Public NextSerial As Integer = 1
    Public Reboots As Integer

    ''' <summary>Device clock, whole seconds.</summary>
    Public Function DevNow() As DateTime
        Dim t = DateTime.Now + ClockOffset
        Return New DateTime(t.Ticks - t.Ticks Mod TimeSpan.TicksPerSecond)
    End Function

    Public Function OffsetText() As String
        Return If(TzOffset < TimeSpan.Zero, "-", "+") & TzOffset.Duration.ToString("hh\:mm")
    End Function

    Public Function FindUser(emp As String) As User
        Return Users.FirstOrDefault(Function(u) u.EmployeeNo = emp)
    End Function

    Public Function FindLib(fdid As String) As FaceLib
        Return Libs.FirstOrDefault(Function(l) l.FDID = fdid)
    End Function

    ''' <summary>Removes a person with every card and face that belongs to them.</summary>
    Public Sub RemoveUser(emp As String)
        Users.RemoveAll(Function(u) u.EmployeeNo = emp)
        Cards.RemoveAll(Function(c) c.EmployeeNo = emp)
        Faces.RemoveAll(Function(f) f.FPID = emp)
    End Sub

    Public Sub Dump()
        SyncLock Lk
            Console.WriteLine("users ({0}):", Users.Count)
            For Each u In Users
                Console.WriteLine("  {0} '{1}' {2} pwd='{3}' ui={4} valid={5} {6}..{7} door={8} plan={9}", u.EmployeeNo, u.Name, u.UserType,
                                  u.Password, u.LocalUIRight, u.ValidEnable, u.BeginTime, u.EndTime, u.DoorRight, u.PlanTemplateNo)
            Next
            Console.WriteLine("cards ({0}):", Cards.Count)
            For Each c In Cards
                Console.WriteLine("  {0} -> {1} ({2})", c.CardNo, c.EmployeeNo, c.CardType)
            Next
            Console.WriteLine("face libraries: " & String.Join(", ", Libs.Select(Function(l) l.FDID & " " & l.LibType & " '" & l.Name & "'")))
            Console.WriteLine("faces ({0}):", Faces.Count)
            For Each f In Faces
                Console.WriteLine("  FDID {0} FPID {1} {2} bytes", f.FDID, f.FPID, If(f.Pic Is Nothing, 0, f.Pic.Length))
            Next
            Console.WriteLine("events ({0}):", Events.Count)
            For Each e In Events
                Console.WriteLine("  #{0} {1:yyyy-MM-ddTHH:mm:ss} major {2} minor 0x{3:x} emp '{4}' card '{5}' {6} label '{7}' temp '{8}' mask '{9}' pic {10}",
                                  e.Serial, e.Time, e.Major, e.Minor, e.EmployeeNo, e.CardNo, e.VerifyMode, e.Label, e.Temperature, e.Mask,
                                  If(e.Pic Is Nothing, 0, e.Pic.Length))
            Next
            Console.WriteLine("plans ({0}):", Plans.Count)
            For Each kv In Plans
                Console.WriteLine("  {0}: {1}", kv.Key, kv.Value)
            Next
            Console.WriteLine("settings: clock {0:yyyy-MM-ddTHH:mm:ss}{1} timeZone '{2}' storage mode '{3}' checkTime '{4}' reboots {5} online {6}",
                              DevNow(), OffsetText(), TimeZone, StorageMode, CheckTime, Reboots, Program.Online)
        End SyncLock
    End Sub
End Module
