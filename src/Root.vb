''' <summary>
''' The FDLib search reply: statusCode 1 is success, MatchList holds the faces found.
''' </summary>
Public Class Root
    Public Property statusCode As Integer
    Public Property totalMatches As Integer
    Public Property MatchList As List(Of MatchListItem)
End Class
