Imports System.IO
Imports System.Net

''' <summary>
''' HTTP requests for loading and saving annotations and images. A non-empty session ID goes
''' with the request as a cookie.
''' </summary>
Friend Class SystemUtil

    Friend Shared Function GetHTTPDownloadStream(ByVal oUri As Uri, ByVal sessionID As String) As Stream
        Return CreateRequest(oUri, sessionID, "GET").GetResponse().GetResponseStream()
    End Function

    ''' <summary>
    ''' A PUT, or a POST when the URI carries a query string, as Save's empty upload chooses.
    ''' </summary>
    Friend Shared Function GetHTTPUploadRequest(ByVal oUri As Uri, ByVal sessionID As String) As HttpWebRequest
        If oUri.Query.Length > 0 Then Return CreateRequest(oUri, sessionID, "POST")
        Return CreateRequest(oUri, sessionID, "PUT")
    End Function

    Private Shared Function CreateRequest(ByVal oUri As Uri, ByVal sessionID As String, ByVal method As String) As HttpWebRequest
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(oUri), HttpWebRequest)
        request.Method = method
        If sessionID.Length > 0 Then request.Headers.Add(HttpRequestHeader.Cookie, "SessionID=" & sessionID)
        Return request
    End Function

End Class
