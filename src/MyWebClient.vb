''' <summary>
''' Web client that gives every request it builds the fixed timeout set below.
''' </summary>
Public Class MyWebClient
    Inherits System.Net.WebClient

    Protected Overrides Function GetWebRequest(ByVal uri As System.Uri) As System.Net.WebRequest
        ' The base class builds the request, and only its timeout is changed afterwards.
        Dim w As System.Net.WebRequest = MyBase.GetWebRequest(uri)
        ' Timeout is in milliseconds: 20 * 60 * 1000 = 1,200,000, twenty minutes.
        w.Timeout = 20 * 60 * 1000
        Return w
    End Function

End Class
