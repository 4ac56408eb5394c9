''' <summary>
''' Plain property classes for a user search result. A root holds the search object, which carries
''' the search ID, status, match counts and a list of user items. Each user item has a validity
''' period and door right plans. The file also defines a match item with face data and a response
''' status with codes and messages. None of these classes has methods.
''' </summary>
Public Class UserInfoSearchRoot
    Public Property UserInfoSearch As SellaVex.UserInfoSearch
End Class
Public Class UserInfoSearch
    Public Property searchID As String
    Public Property responseStatusStrg As String
    Public Property numOfMatches As Integer
    Public Property totalMatches As Integer
    ''' <summary>
    ''' List properties are not initialized, so they stay Nothing until assigned.
    ''' </summary>
    Public Property UserInfo As List(Of UserInfoItem)
End Class


Public Class UserInfoItem
    Public Property employeeNo As String
    Public Property name As String
    Public Property userType As String
    ''' <summary>
    ''' Flags such as this one and Valid.enable are kept as text, not parsed to Boolean.
    ''' </summary>
    Public Property closeDelayEnabled As String
    Public Property Valid As Valid
    Public Property belongGroup As String
    Public Property password As String
    Public Property doorRight As String
    Public Property RightPlan As List(Of RightPlanItem)
    Public Property maxOpenDoorTime As Integer
    Public Property openDoorTime As Integer
    Public Property userVerifyMode As String
    Public Property localUIRight As String
End Class

Public Class Valid
    Public Property enable As String
    ''' <summary>
    ''' Begin and end times are plain strings, and no date parsing is done here.
    ''' </summary>
    Public Property beginTime As String
    Public Property endTime As String
    Public Property timeType As String
End Class

Public Class RightPlanItem
    Public Property doorNo As Integer
    Public Property planTemplateNo As String


End Class


Public Class MatchListItem
    Public Property FPID As String
    Public Property faceURL As String

    Public Property name As String
    Public Property modelData As String


End Class


Public Class ResponseStatus
    Public Property requestURL As String
    Public Property statusCode As Integer
    Public Property statusString As String
    ''' <summary>
    ''' Unlike statusCode and errorCode, the sub-status code is stored as a string.
    ''' </summary>
    Public Property subStatusCode As String
    Public Property errorCode As Integer
    Public Property errorMsg As String

End Class
