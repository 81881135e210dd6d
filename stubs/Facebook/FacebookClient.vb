' Stand-in for the Facebook SDK's FacebookClient (not the SDK itself): only the members that
' FacebookPoster calls. It sends real HTTP requests to https://graph.facebook.com/ (or to
' STUBS_URL, see StubsUrl.vb): GET with the token, POST as a form, or as multipart when a
' FacebookMediaStream is among the parameters. The answer is a JSON object; a Graph error answer
' becomes an exception carrying the error's message.
Imports Newtonsoft.Json.Linq

Public Class FacebookClient

    Private Const C_GRAPH_URL As String = "https://graph.facebook.com/"

    Private ReadOnly _AccessToken As String

    Public Sub New()
        _AccessToken = ""
    End Sub

    Public Sub New(accessToken As String)
        _AccessToken = accessToken
    End Sub

    Public Function [Get](path As String) As Object
        Return [Get](Of Object)(path)
    End Function

    Public Function [Get](Of T)(path As String) As T
        Dim request As HttpWebRequest = CreateRequest(path, Not String.IsNullOrEmpty(_AccessToken))
        Return ReadAnswer(request).ToObject(Of T)
    End Function

    Public Function Post(path As String, parameters As Object) As Object
        Dim values As New Dictionary(Of String, Object)(CType(parameters, IDictionary(Of String, Object)))
        If Not String.IsNullOrEmpty(_AccessToken) Then values("access_token") = _AccessToken
        Dim request As HttpWebRequest = CreateRequest(path, False)
        request.Method = "POST"
        Dim body As New MemoryStream
        If values.Values.OfType(Of FacebookMediaStream).Any Then
            Dim boundary As String = "----stub" & Guid.NewGuid.ToString("N")
            request.ContentType = "multipart/form-data; boundary=" & boundary
            For Each pair In values
                Dim media = TryCast(pair.Value, FacebookMediaStream)
                Dim head As String = $"--{boundary}{vbCrLf}Content-Disposition: form-data; name=""{pair.Key}"""
                If media Is Nothing Then
                    WriteText(body, $"{head}{vbCrLf}{vbCrLf}{pair.Value}{vbCrLf}")
                Else
                    WriteText(body, $"{head}; filename=""{media.FileName}""{vbCrLf}Content-Type: {media.ContentType}{vbCrLf}{vbCrLf}")
                    Using source As Stream = media.GetValue
                        source.CopyTo(body)
                    End Using
                    WriteText(body, vbCrLf)
                End If
            Next
            WriteText(body, $"--{boundary}--{vbCrLf}")
        Else
            request.ContentType = "application/x-www-form-urlencoded"
            WriteText(body, String.Join("&", values.Select(Function(pair) pair.Key & "=" & Uri.EscapeDataString(CStr(pair.Value)))))
        End If
        request.ContentLength = body.Length
        Using upload As Stream = request.GetRequestStream
            body.WriteTo(upload)
        End Using
        Return ReadAnswer(request)
    End Function

    Private Function CreateRequest(path As String, withToken As Boolean) As HttpWebRequest
        Dim url As String = C_GRAPH_URL & path.TrimStart("/"c)
        If withToken Then url &= If(url.Contains("?"), "&", "?") & "access_token=" & Uri.EscapeDataString(_AccessToken)
        Return CType(WebRequest.Create(MapUrl(url)), HttpWebRequest)
    End Function

    Private Shared Sub WriteText(target As Stream, text As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        target.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Reads the answer's JSON; an error answer (HTTP error or an "error" object) is thrown.
    ''' </summary>
    Private Shared Function ReadAnswer(request As HttpWebRequest) As JToken
        Dim text As String
        Try
            Using response As WebResponse = request.GetResponse, reader As New StreamReader(response.GetResponseStream)
                text = reader.ReadToEnd
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using reader As New StreamReader(ex.Response.GetResponseStream)
                text = reader.ReadToEnd
            End Using
        End Try
        Dim answer As JToken = JToken.Parse(text)
        If answer.Type = JTokenType.Object AndAlso answer("error") IsNot Nothing Then
            Throw New Exception(CStr(answer("error")("message")))
        End If
        Return answer
    End Function

End Class
