''' <summary>
''' Held by C_Relog; no member of it is used.
''' </summary>
Public Class EHDemoPublic
End Class
