' Stand-in for the Facebook SDK's FacebookMediaStream (not the SDK itself): a file to upload, sent
' by FacebookClient.Post as a multipart part.
Public Class FacebookMediaStream

    Private _Value As Stream

    Public Property ContentType As String
    Public Property FileName As String

    Public Function SetValue(value As Stream) As FacebookMediaStream
        _Value = value
        Return Me
    End Function

    Public Function GetValue() As Stream
        Return _Value
    End Function

End Class
