''' <summary>
''' Plain data holders with public fields and no behaviour: person and machine records carry
''' identity, group, database and department strings, and the machine record also keeps a
''' string-keyed table of TimeRow entries.
''' </summary>
Public Class Line_PersonPlus


    Public LastTime As DateTime = Date.Now
    Public UID As String = ""
    Public Name_Surname As String = ""
    Public UIDGroup As String = ""
    Public DatabaseName As String = ""
    Public DepartmentName As String = ""


End Class

Public Class Line_MachinePlus


    Public LastTime As DateTime = Date.Now
    Public UID As String = ""
    Public UIDGroup As String = ""
    Public MachName As String = ""
    Public DatabaseName As String = ""
    Public DepartmentName As String = ""

    ''' <summary>
    ''' Created empty with each machine record, so callers can add rows without a null check.
    ''' </summary>
    Public TimeTable As New Dictionary(Of String, TimeRow)
    Public LastTime_Clr As DateTime = Date.Now


End Class
Public Class TimeRow

    Public Temp As String


    Public PersonCode As String

End Class


Public Class Line_Person

    Public Name_Surname As String = ""


    Public Cm1Name As String = ""

    Public Cm2Name As String = ""


    Public PositionName As String = ""


End Class
