''' <summary>
''' Root wrapper holding a single AcsEvent; it carries no data of its own, so readers must go
''' through AcsEvent to reach the records.
''' </summary>
Public Class AcsEventObject
    Public Property AcsEvent As AcsEvent
End Class

''' <summary>
''' Holds the counts and status of one result batch together with its records; numOfMatches and
''' totalMatches are separate Integers, and nothing here ties them to InfoList.Count.
''' </summary>
Public Class AcsEvent
    Public Property searchID As String
    Public Property responseStatusStrg As String
    Public Property numOfMatches As Integer
    Public Property totalMatches As Integer

    ''' <summary>
    ''' Stays Nothing until assigned, so code that loops over it should check for Nothing first.
    ''' </summary>
    Public Property InfoList As List(Of InfoListItem)

End Class

''' <summary>
''' One event record; any Integer property that is never set keeps its default of 0, and any String
''' stays Nothing.
''' </summary>
Public Class InfoListItem

    Public Property major As Integer 'Event main type
    Public Property minor As Integer 'Subtype of the event
    ''' <summary>
    ''' Kept as text with its offset, so comparing or sorting times needs parsing first.
    ''' </summary>
    Public Property time As String '2022-06-18T15:34:06+08:00
    Public Property netUser As String
    Public Property remoteHostAddr As String
    Public Property cardNo As String 'cardno
    Public Property cardType As Integer
    Public Property whiteListNo As Integer
    Public Property reportChannel As Integer
    Public Property cardReaderKind As Integer
    Public Property cardReaderNo As Integer
    Public Property doorNo As Integer
    Public Property verifyNo As Integer
    Public Property alarmInNo As Integer
    Public Property alarmOutNo As Integer
    Public Property caseSensorNo As Integer
    Public Property RS485No As Integer
    Public Property multiCardGroupNo As Integer
    Public Property accessChannel As Integer
    Public Property deviceNo As Integer
    Public Property distractControlNo As Integer
    Public Property employeeNoString As String 'employee number
    Public Property localControllerID As Integer
    Public Property InternetAccess As Integer
    Public Property type As Integer
    Public Property MACAddr As String
    Public Property swipeCardType As Integer
    Public Property serialNo As Integer
    Public Property channelControllerID As Integer
    Public Property channelControllerLampID As Integer
    Public Property channelControllerIRAdaptorID As Integer
    Public Property channelControllerIREmitterID As Integer
    Public Property userType As String
    Public Property currentVerifyMode As String
    Public Property filename As String
    Public Property attendanceStatus As String ' break_go_in
    Public Property label As String 'lunch-in
    Public Property statusValue As String
    Public Property pictureURL As String
    Public Property picturesNumber As String '0
    ''' <summary>
    ''' A String rather than a number, so arithmetic or comparison needs a conversion that can fail.
    ''' </summary>
    Public Property currTemperature As String '36.3
    Public Property mask As String
End Class
