''' <summary>
''' Names the minor type of a live EHome access event with the program's own code tables (C_Relog).
''' </summary>
Public Class TypeMapEhome
    Private Relog As New C_Relog

    Public Function ProcessMinorType(ByVal major As Integer, ByVal minor As Integer) As String
        Return Relog.ProcessMinorType(major.ToString, minor.ToString)
    End Function
End Class
