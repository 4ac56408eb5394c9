''' <summary>
''' Holds a device's firmware version and release date as strings.
''' </summary>
Public Class DeviceInfoSearchRoot
    Public Property DeviceInfo As DeviceInfo
    End Class
Public Class DeviceInfo
    Public Property firmwareVersion As String
    Public Property firmwareReleasedDate As String
End Class
