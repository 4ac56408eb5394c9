''' <summary>
''' The access-event API service of C_ServiceHK. No part of the program calls a member of it yet.
''' </summary>
Public Class C_APIEventLog
End Class
