' Stand-in for LinqToTwitter's PinAuthorizer and InMemoryCredentials (not the library itself): only
' the members CTwitter calls. Authorize runs the OAuth PIN flow over HTTP against the URLs that are
' set (or STUBS_URL, see StubsUrl.vb): a request token, GoToTwitterAuthorization with the
' authorisation link, GetPin, then the access token into Credentials.
Imports System.Collections.Specialized
Imports System.Text
Imports System.Web

Public Class InMemoryCredentials

    Public Property ConsumerKey As String
    Public Property ConsumerSecret As String
    ''' <summary>The access token.</summary>
    Public Property OAuthToken As String
    ''' <summary>The access token's secret.</summary>
    Public Property AccessToken As String

End Class

Public Class PinAuthorizer

    Public Property Credentials As InMemoryCredentials
    Public Property UseCompression As Boolean
    Public Property OAuthRequestTokenUrl As String
    Public Property OAuthAuthorizeUrl As String
    Public Property OAuthAccessTokenUrl As String
    Public Property GoToTwitterAuthorization As Action(Of String)
    Public Property GetPin As Func(Of String)

    ''' <summary>
    ''' True when the credentials hold both the access token and its secret.
    ''' </summary>
    Public ReadOnly Property IsAuthorized As Boolean
        Get
            Return Credentials IsNot Nothing AndAlso Not String.IsNullOrEmpty(Credentials.OAuthToken) AndAlso Not String.IsNullOrEmpty(Credentials.AccessToken)
        End Get
    End Property

    Public Sub Authorize()
        Dim requestToken As NameValueCollection = HttpUtility.ParseQueryString(Send("POST", OAuthRequestTokenUrl, New Dictionary(Of String, String), New Dictionary(Of String, String) From {{"oauth_callback", "oob"}}))
        GoToTwitterAuthorization.Invoke(OAuthAuthorizeUrl & "?oauth_token=" & Uri.EscapeDataString(requestToken("oauth_token")))
        Dim access As NameValueCollection = HttpUtility.ParseQueryString(Send("POST", OAuthAccessTokenUrl, New Dictionary(Of String, String),
            New Dictionary(Of String, String) From {{"oauth_token", requestToken("oauth_token")}, {"oauth_verifier", GetPin.Invoke}}))
        Credentials.OAuthToken = access("oauth_token")
        Credentials.AccessToken = access("oauth_token_secret")
    End Sub

    ''' <summary>
    ''' Sends a request with an OAuth header (the consumer key, and the access token once there is
    ''' one) and returns the answer's text; an HTTP error is thrown with the answer's text.
    ''' </summary>
    Friend Function Send(method As String, url As String, fields As Dictionary(Of String, String), Optional oauth As Dictionary(Of String, String) = Nothing) As String
        Dim header As New Dictionary(Of String, String) From {
            {"oauth_consumer_key", Credentials.ConsumerKey}, {"oauth_nonce", Guid.NewGuid.ToString("N")}, {"oauth_version", "1.0"},
            {"oauth_timestamp", CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds).ToString}}
        If oauth Is Nothing AndAlso Not String.IsNullOrEmpty(Credentials.OAuthToken) Then header("oauth_token") = Credentials.OAuthToken
        For Each pair In If(oauth, New Dictionary(Of String, String))
            header(pair.Key) = pair.Value
        Next
        Dim query As String = String.Join("&", fields.Select(Function(pair) pair.Key & "=" & Uri.EscapeDataString(pair.Value)))
        If method = "GET" AndAlso query <> "" Then url &= "?" & query
        Dim request = CType(WebRequest.Create(MapUrl(url)), HttpWebRequest)
        request.Method = method
        request.Headers("Authorization") = "OAuth " & String.Join(", ", header.Select(Function(pair) $"{pair.Key}=""{Uri.EscapeDataString(pair.Value & "")}"""))
        If UseCompression Then request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        If method = "POST" Then
            Dim body As Byte() = Encoding.UTF8.GetBytes(query)
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = body.Length
            Using upload As Stream = request.GetRequestStream
                upload.Write(body, 0, body.Length)
            End Using
        End If
        Try
            Using response As WebResponse = request.GetResponse, reader As New StreamReader(response.GetResponseStream)
                Return reader.ReadToEnd
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using reader As New StreamReader(ex.Response.GetResponseStream)
                Dim text As String = reader.ReadToEnd
                Throw New Exception(If(text.StartsWith("{"), CStr(Newtonsoft.Json.Linq.JObject.Parse(text).SelectToken("errors[0].message")), text), ex)
            End Using
        End Try
    End Function

End Class
