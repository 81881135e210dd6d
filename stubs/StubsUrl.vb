' Stand-in helper shared by the stand-ins in stubs/: when the environment variable STUBS_URL is
' set, a request for https://HOST/PATH?QUERY goes to STUBS_URL + HOST/PATH?QUERY instead.
Friend Module StubsUrl

    Friend Function MapUrl(url As String) As String
        Dim root As String = Environment.GetEnvironmentVariable("STUBS_URL")
        If String.IsNullOrEmpty(root) Then Return url
        Dim address As New Uri(url)
        Return root.TrimEnd("/"c) & "/" & address.Host & address.PathAndQuery
    End Function

End Module
