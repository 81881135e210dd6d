' Stand-in for CefSharp's ChromiumWebBrowser (not the Chromium renderer): only the members the
' project calls. Load fetches the address over HTTP (or from STUBS_URL, see StubsUrl.vb) without
' following redirects by itself, raises FrameLoadStart for the address and then for each
' redirect's Location in turn, and shows the last page's text so a user can read it.
Imports System.Text.RegularExpressions

Public Class FrameLoadStartEventArgs
    Inherits EventArgs

    Public Sub New(url As String)
        Me.Url = url
    End Sub

    Public ReadOnly Property Url As String

End Class

Public Interface IBrowser
    Sub CloseBrowser(forceClose As Boolean)
End Interface

Namespace WinForms

    Public Class ChromiumWebBrowser
        Inherits Control
        Implements IBrowser

        Private Const C_MAX_REDIRECTS As Integer = 20

        Private ReadOnly _Page As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}

        Public Event FrameLoadStart As EventHandler(Of FrameLoadStartEventArgs)

        Public Property ActivateBrowserOnCreation As Boolean

        Public Sub New(address As String)
            Controls.Add(_Page)
            If address <> "about:blank" Then Load(address)
        End Sub

        Public Sub Load(url As String)
            Try
                For redirect As Integer = 0 To C_MAX_REDIRECTS
                    ' This stub raises the event synchronously on the calling thread, whereas
                    ' CefSharp raises FrameLoadStart on a CEF thread rather than the UI thread.
                    RaiseEvent FrameLoadStart(Me, New FrameLoadStartEventArgs(url))
                    Dim request = CType(WebRequest.Create(MapUrl(url.Split("#"c)(0))), HttpWebRequest)
                    request.AllowAutoRedirect = False
                    Dim response As HttpWebResponse
                    Try
                        response = CType(request.GetResponse, HttpWebResponse)
                    Catch ex As WebException When ex.Response IsNot Nothing
                        response = CType(ex.Response, HttpWebResponse)
                    End Try
                    Using response
                        Dim location As String = response.Headers("Location")
                        If String.IsNullOrEmpty(location) Then
                            Using reader As New StreamReader(response.GetResponseStream)
                                ShowPage(reader.ReadToEnd)
                            End Using
                            Exit Sub
                        End If
                        url = New Uri(New Uri(url), location).ToString
                    End Using
                Next
            Catch ex As WebException
                ShowPage(ex.Message)
            End Try
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            _Page.Bounds = ClientRectangle
        End Sub

        Public Function GetBrowser() As IBrowser
            Return Me
        End Function

        ''' <summary>
        ''' In CefSharp this closes the underlying browser, but this stub ignores forceClose and
        ''' only clears the shown text, so the control stays usable.
        ''' </summary>
        Public Sub CloseBrowser(forceClose As Boolean) Implements IBrowser.CloseBrowser
            _Page.Clear()
        End Sub

        Private Sub ShowPage(html As String)
            Dim text As String = Regex.Replace(html, "<(script|style)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<(br|/p|/div|/h\d)[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
            _Page.Text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]+>", "")).Trim
        End Sub

    End Class

End Namespace
