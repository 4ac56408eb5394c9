''' <summary>
''' Names the minor type of an event read through the LAN SDK into CsTemp, with the program's own
''' code tables (C_Relog).
''' </summary>
Public Class TypeMap
    Public CsTemp As String = ""
    Private Relog As New C_Relog

    Public Sub AlarmMinorTypeMap(ByVal struEventCfg As CHCNetSDK.NET_DVR_ACS_EVENT_CFG)
        CsTemp = Relog.AlarmMinorTypeMap(CInt(struEventCfg.dwMinor))
    End Sub

    Public Sub ExceptionMinorTypeMap(ByVal struEventCfg As CHCNetSDK.NET_DVR_ACS_EVENT_CFG)
        CsTemp = Relog.ExceptionMinorTypeMap(CInt(struEventCfg.dwMinor))
    End Sub

    Public Sub OperationMinorTypeMap(ByVal struEventCfg As CHCNetSDK.NET_DVR_ACS_EVENT_CFG)
        CsTemp = Relog.OperationMinorTypeMap(CInt(struEventCfg.dwMinor))
    End Sub

    Public Sub EventMinorTypeMap(ByVal struEventCfg As CHCNetSDK.NET_DVR_ACS_EVENT_CFG)
        CsTemp = Relog.EventMinorTypeMap(CInt(struEventCfg.dwMinor))
    End Sub
End Class
