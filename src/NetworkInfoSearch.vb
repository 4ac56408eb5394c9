''' <summary>
''' Wraps a single IP address string under the property IPAddress.
''' </summary>
Public Class NetworkInfoSearchRoot
    Public Property IPAddress As NetworkInfo

End Class
Public Class NetworkInfo
    Public Property ipAddress As String
End Class
