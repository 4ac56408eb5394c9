''' <summary>
''' Each member is one value for the whole process, shared by every caller.
''' </summary>
Module ModulClass
    Public TSVName As String
    Public TDBName As String
    Public TUID As String
    Public TPW As String
    Public TIP As String
    Public Auten As String
    Public sqlcon As String
    Public sqlconBosch As String
    Public sycon As String
    Public sOleDB As String
    Public adoConn As Byte = 1
    ''' <summary>
    ''' "#.00" always gives two decimals and drops the leading zero below 1, e.g. 0.5 becomes ".50".
    ''' </summary>
    Public CkDigi As String = "#.00"
    ''' <summary>
    ''' Read once, when the module is first used.
    ''' </summary>
    Public Com_name As String = Environment.MachineName
    Public Ck_HasKey As String
    Public Ck_HasP As String = ""
    Public CMD As String = ""
    Public pathPhoto As String = ""
    Public Ck_TigerDB As Boolean = False
    Public Ck_Case As Integer = 1
    Public cmdsqlStr As String
    Public cExecute As connExecute
    Public sqlStr As String
    Public ds_MENU As New DataSet
    ''' <summary>
    ''' A fixed en-US culture, so numbers and dates formatted with it ignore the machine's regional
    ''' settings.
    ''' </summary>
    Public cien As New System.Globalization.CultureInfo("en-US")
    Public Lang As String

    Public SendLang As String = "E"
    Public SetURL As String = ""
    ''' <summary>
    ''' The LINE Notify endpoint; the start takes another from the environment variable
    ''' LINE_NOTIFY_URL when it is set.
    ''' </summary>
    Public LineNotifyURL As String = "https://notify-api.line.me/api/notify"
    Public FilePath_Face As String = ""
    Public FilePath_temperature As String = ""
    Public FilePath_Facehttp As String = ""
    Public CkCountRestart As Integer = 0
    Public AddPersonCardID As String = ""
    Public TempOver As String = ""
    Public chkLinePerson As Boolean = False
    Public chkLineCmb As Boolean = False
    Public chkLineMach As Boolean = False
    Public useTemp As Boolean = False
    Public chkUnRegisPerson As Boolean = False
    Public Ck_LineNotifyImage As Boolean = False
    Public Ck_LineNotifyPlus As Boolean = False
    Public Service_LineNotifyPlus As New C_LineAPINotifyPlus
    Public UseSecound As Boolean = False
    Private TmpFormat As String
    Public formatpersonCode As String

    ''' <summary>
    ''' A device time such as "2024-01-15T08:15:30+07:00" becomes "2024-01-15 08:15:30": the offset
    ''' is dropped, so the time stays the device's own local time.
    ''' </summary>
    Public Function ConvertDateRelog(ByVal s As String) As String
        Return Left(s & "", 19).Replace("T", " ")
    End Function
End Module
