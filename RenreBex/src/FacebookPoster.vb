' Posts text and images to Facebook feeds and pages through the Facebook SDK, and keeps the user
' token and a list of page tokens in the registry between runs. The expected order is to set
' AuthRegKey, call Initialise to load stored tokens, call Authenticate when the user token is
' missing or expired, call AcquirePages to refresh the page list, call Post as often as needed,
' and finally call Close. Authenticate gets a short-lived token from a browser dialog and
' exchanges it for a long-lived one. AcquirePages then merges the pages returned for that token
' into UserPages. Post scales and re-encodes images into a temp file before uploading, and Close
' writes every token back and deletes those files.
Option Explicit On


Imports System.IO
Imports Facebook
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Drawing.Imaging
Imports System.Drawing

Public Class FacebookPoster



    ''' <summary>
    ''' Longest side in pixels an uploaded image may have. FillImageParameters scales larger images
    ''' down so that both sides fit.
    ''' </summary>
    Const FB_MAX_IMG_SIZE As Integer = 960
    ''' <summary>
    ''' Number of numbered Page.N registry slots that ReadRegistryTokens probes at startup.
    ''' </summary>
    Const MAX_PAGE_TOKENS As Integer = 100

    ''' <summary>
    ''' Set by Post when the request throws. A later successful Post leaves it unchanged.
    ''' </summary>
    Private _LastError As String = ""


    Public Class FacebookPageDescriptor

        Public Property PageId As String
        Public Property PageName As String
        Public Property AccessToken As String
        ''' <summary>
        ''' Set sixty days ahead when a page is first acquired, or read back from the registry.
        ''' HasValidPageToken compares it with the current time.
        ''' </summary>
        Public Property ExpiryDateUtc As DateTime

    End Class

    Private _ConsumerKey As String = ""
    Private _ConsumerSecret As String = ""
    ''' <summary>
    ''' Holds the long-lived token after Authenticate, or the token restored from the registry. Post
    ''' uses it when no stored page matches the requested ID.
    ''' </summary>
    Private _UserAccessToken As String = ""

    Public Property LastError As String
        Get
            Return _LastError
        End Get
        Set(value As String)
            _LastError = value
        End Set
    End Property
    Public Property ConsumerKey As String
        Get
            Return _ConsumerKey
        End Get
        Set(value As String)
            _ConsumerKey = value
        End Set
    End Property

    Public Property ConsumerSecret As String
        Get
            Return _ConsumerSecret
        End Get
        Set(value As String)
            _ConsumerSecret = value
        End Set
    End Property


    Public Property UserAccessToken As String
        Get
            Return _UserAccessToken
        End Get
        Set(value As String)
            _UserAccessToken = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at construction time, so a fresh instance reads as expired until a token is loaded or
    ''' obtained.
    ''' </summary>
    Private _UserTokenExpiryDateUtc As Date = Now.ToUniversalTime
    ''' <summary>
    ''' Full registry path, built by the AuthRegKey setter under a fixed HKEY_CURRENT_USER prefix.
    ''' </summary>
    Private _AuthRegKey As String = ""
    Private _UserPages As New List(Of FacebookPageDescriptor)
    ''' <summary>
    ''' Temp images written by FillImageParameters and deleted in Close. The same path can appear
    ''' more than once when repeated uploads share an extension.
    ''' </summary>
    Private _TempFiles As New List(Of String)
    ''' <summary>
    ''' Page ID of the last successful Post, or zero after a user-feed post. Persisted under the
    ''' LastPageID value name.
    ''' </summary>
    Private _LastPageID As Long
    ''' <summary>
    ''' Scope string that Authenticate inserts unchanged into the login URL.
    ''' </summary>
    Private _Permissions As String = ""


    Public ReadOnly Property AuthTokenExpiryDateUtc As Date
        Get
            Return _UserTokenExpiryDateUtc
        End Get
    End Property

    ''' <summary>
    ''' Loads stored tokens and pages from the registry and records the scope for a later
    ''' Authenticate. AuthRegKey must be set first because the registry read uses it.
    ''' </summary>
    Public Sub Initialise(Optional ByRef Permissions As String = "")
        ___PSDebug.EnterMethod(Permissions)
        ReadRegistryTokens()
        _Permissions = Permissions
        ' perms : manage_pages,publish_pages,publish_actions
        ___PSDebug.ExitMethod()
    End Sub




    ''' <summary>
    ''' Shows the login dialog for the token flow (response_type=token), then exchanges the returned
    ''' short-lived token for a long-lived one. Cancelling the dialog throws
    ''' InvalidOperationException. Every failure is logged and rethrown, so callers must catch it.
    ''' </summary>
    Public Sub Authenticate()
        ___PSDebug.EnterMethod()
        Try
            Const redirectUri As String = "https://www.facebook.com/connect/login_success.html"
            Dim fbLoginUrl As String = $"https://www.facebook.com/dialog/oauth?client_id={ConsumerKey}&" _
                & $"redirect_uri={redirectUri}&" _
                & $"scope={_Permissions}&response_type=token"


            Using fbForm As New frmFacebookBrowser
                fbForm.FacebookAuthUri = New Uri(fbLoginUrl)
                fbForm.ShowDialog()
                If fbForm.Cancelled Then
                    Throw New InvalidOperationException("The login process was cancelled by the user.")
                End If
                UserAccessToken = fbForm.OAuthCode
                ' Provisional expiry taken from the dialog's seconds count, replaced by
                ' GetLongLivedToken when the exchange returns expires_in. Example: a TokenExpires
                ' of 5400 gives ninety minutes from now, converted to UTC.
                _UserTokenExpiryDateUtc = Now.AddSeconds(fbForm.TokenExpires).ToUniversalTime
            End Using
            ' Uses the token just stored from the dialog. If the exchange throws, that short-lived
            ' token stays in UserAccessToken.
            GetLongLivedToken(UserAccessToken)
        Catch ex As Exception
            ___PSDebug.Append(ex.Message)
            Throw
        Finally
            ___PSDebug.ExitMethod()

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the ID is positive and matches a stored page whose expiry is still in
    ''' the future.
    ''' </summary>
    Public Function HasValidPageToken(pageId As Decimal) As Boolean

        ___PSDebug.EnterMethod()

        If pageId <= 0 Then
            ___PSDebug.ExitMethod($"No page token for page ID {pageId}")
            Return False
        End If

        Dim ptoken = (From p In _UserPages Where p.PageId = pageId).FirstOrDefault

        If ptoken Is Nothing Then
            ___PSDebug.ExitMethod($"No page token for page ID {pageId}")
            Return False
        End If
        ___PSDebug.ExitMethod($"Page token for page ID {pageId} expires {ptoken.ExpiryDateUtc.ToLocalTime}")
        ' Example: a page stored with yesterday's expiry returns False even though its token is
        ' still listed. AcquirePages gives such an entry a fresh sixty days.
        Return ptoken.ExpiryDateUtc.ToLocalTime > Now

    End Function

    ''' <summary>
    ''' Calls oauth/access_token with the fb_exchange_token grant and copies access_token and
    ''' expires_in from the JSON reply. A reply without expires_in is treated as non-expiring, with
    ''' the expiry set 123 years ahead. Request errors are not caught here, so they reach the
    ''' handler in Authenticate.
    ''' </summary>
    Public Sub GetLongLivedToken(shortToken As String)
        Dim expiryFound As Boolean
        For Each prop As JProperty In JObject.Parse((New FacebookClient).Get($"oauth/access_token?grant_type=fb_exchange_token&client_id={ConsumerKey}&client_secret={ConsumerSecret}&fb_exchange_token={shortToken}").ToString).Children
            Select Case prop.Name
                Case "access_token"
                    UserAccessToken = CStr(prop.Value)
                Case "expires_in"
                    expiryFound = True
                    ' Example: an expires_in of 5184000 seconds gives an expiry sixty days from
                    ' now, in UTC.
                    _UserTokenExpiryDateUtc = Date.UtcNow.AddSeconds(prop.Value.Value(Of Double))
            End Select

        Next
        If Not expiryFound Then
            _UserTokenExpiryDateUtc = Now.AddYears(123)
        End If
    End Sub

    ''' <summary>
    ''' Fetches /me/accounts with the user token and merges each returned page into UserPages. Known
    ''' pages get their token and name refreshed, unknown pages are appended, and stored pages
    ''' missing from the reply are removed. Returns False on any exception after logging it.
    ''' </summary>
    Public Function AcquirePages() As Boolean

        ___PSDebug.EnterMethod()
        Try
            Dim accountsResponse As IJEnumerable(Of JToken) = JObject.Parse((New FacebookClient(UserAccessToken).Get(Of Object)($"/me/accounts?app_secret={ConsumerSecret}")).ToString).Children
            For Each prop As JProperty In accountsResponse
                Select Case prop.Name
                Case "data"
                    Dim pageItems As IEnumerable(Of JToken) = prop.Value.Children
                    Dim foundPageIds As New List(Of String)
                    For Each jitem As JToken In pageItems
                        Dim newDesc As New FacebookPageDescriptor
                        ' The id is read as a Decimal and then turned into text. This gives the
                        ' same form that Post builds with CStr for the request path.
                        newDesc.PageId = CStr(jitem.Value(Of Decimal)("id"))
                        newDesc.PageName = jitem.Value(Of String)("name")
                        newDesc.AccessToken = jitem.Value(Of String)("access_token")
                        ' New pages get a sixty-day expiry counted from now. The reply's own
                        ' expiry is not read.
                        newDesc.ExpiryDateUtc = Now.AddDays(60).ToUniversalTime
                        foundPageIds.Add(newDesc.PageId)
                        Dim isNewPage As Boolean = True
                        For tokNo = 0 To _UserPages.Count - 1
                            If _UserPages(tokNo).PageId = newDesc.PageId Then
                                _UserPages.Item(tokNo).AccessToken = newDesc.AccessToken
                                _UserPages.Item(tokNo).PageName = newDesc.PageName
                                ' Do not extend any known expiry date.
                                If _UserPages.Item(tokNo).ExpiryDateUtc.ToLocalTime < Now Then
                                    _UserPages.Item(tokNo).ExpiryDateUtc = newDesc.ExpiryDateUtc
                                End If
                                isNewPage = False
                            End If
                        Next
                        If isNewPage Then
                            _UserPages.Add(newDesc)
                        End If
                    Next
                    ' Remove any page ids that are no longer authorised
                    For pageNo = _UserPages.Count - 1 To 0 Step -1
                        ' The loop runs backwards so that RemoveAt does not shift entries still to
                        ' be checked. Example: with three stored pages and only the first two
                        ' returned, index 2 is removed and indexes 1 and 0 stay.
                        If Not foundPageIds.Contains(_UserPages.Item(pageNo).PageId) Then _UserPages.RemoveAt(pageNo)
                    Next
                End Select
            Next
            ' Also reached when the reply has no data property, in which case UserPages is left
            ' unchanged.
            Return True
        Catch ex As Exception
            ___PSDebug.AppendException(___PSDebug.DebugMode, ex)
            Return False
        Finally
            ___PSDebug.ExitMethod()
        End Try

    End Function
    ''' <summary>
    ''' Returns the live list, so changes a caller makes to it are saved by Close.
    ''' </summary>
    Public ReadOnly Property UserPages As List(Of FacebookPageDescriptor)
        Get
            Return _UserPages
        End Get
    End Property

    ''' <summary>
    ''' A message or an existing image file is required. An image makes this a photo upload with
    ''' Message (which may be empty) as caption; otherwise it is a feed post. A PageID with no
    ''' stored page falls back to the user token. LastError is set only when the request itself
    ''' fails.
    ''' </summary>
    Public Function Post(Optional ByRef Message As String = "",
                         Optional ByRef LocalImagePath As String = "",
                         Optional PageID As Decimal = 0) As Boolean

        ___PSDebug.EnterMethod()
        ' An existing image alone is enough, and so is a message alone. A message with a missing
        ' image file falls through to a text post.
        If String.IsNullOrEmpty(Message) AndAlso Not System.IO.File.Exists(LocalImagePath) Then
            ___PSDebug.ExitMethod("Message and image are empty")
            Return False
        End If

        Dim ops As New Dictionary(Of String, Object)
        ' Default token, used for user-feed posts and for page IDs not found in UserPages.
        Dim useToken As String = UserAccessToken

        Dim tokenExpiry As Date
        ' The page token's expiry is only logged here. An expired page token is still sent, and a
        ' rejection surfaces as a request failure.
        If PageID > 0 Then
            For Each pageDesc As FacebookPageDescriptor In _UserPages
                If pageDesc.PageId = PageID Then
                    useToken = pageDesc.AccessToken
                    tokenExpiry = pageDesc.ExpiryDateUtc.ToLocalTime
                    Exit For
                End If
            Next
        End If

        ___PSDebug.Append($"Using Access token expire at {tokenExpiry}")

        Try
            If System.IO.File.Exists(LocalImagePath) Then
                ' On this path nothing is posted and LastError is not set, because no request was
                ' made.
                If Not FillImageParameters(LocalImagePath, Message, ops) Then
                    ___PSDebug.ExitMethod("FillImageParameters failed.")
                    Return False
                End If
                ' Added after the image parameters, so source, width and height are already in
                ' ops.
                ops.Add("caption", Message)
            Else
                ' Plain Message
                ops.Add("message", Message)
            End If

            Dim fb As New FacebookClient(useToken)

            ' Example: PageID 0 with an image posts to /photos, and PageID 123 without an image
            ' posts to 123/feed. A PageID that matched no stored page still targets that page's
            ' path, but with the user token.
            If PageID = 0 Then
                If System.IO.File.Exists(LocalImagePath) Then
                    fb.Post("/photos", ops)
                Else
                    fb.Post("/me/feed", ops)
                End If
            Else
                If System.IO.File.Exists(LocalImagePath) Then
                    fb.Post(CStr(PageID) & "/photos", ops)
                Else
                    fb.Post(CStr(PageID) & "/feed", ops)
                End If
            End If
            ' _LastPageID is updated only after the request returns without an exception.
            Post = True
            _LastPageID = CLng(PageID)
        Catch ex As Exception
            ' When there is an inner exception, its message is appended after a line feed.
            LastError = ex.Message
            If ex.InnerException IsNot Nothing Then
                LastError &= vbLf & ex.InnerException.Message
            End If
            ___PSDebug.Append(ex.Message)
            Post = False
        End Try

        ___PSDebug.ExitMethod()

    End Function

    ''' <summary>
    ''' Checks only the last four characters, ignoring case, so a name ending in .jpeg is rejected.
    ''' Accepts the same extensions as FillImageParameters.
    ''' </summary>
    Public Function IsImageFormatSupported(ByRef ImagePath As String) As Boolean

        Select Case Right(ImagePath.ToUpper, 4)
            Case ".JPG", ".PNG", ".GIF", ".BMP"
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Re-encodes the image into a temp file, scaling it down when either side exceeds
    ''' FB_MAX_IMG_SIZE. It then adds the file, with its final width and height, to params. Returns
    ''' False only for an unsupported extension. Exceptions from loading or saving the image
    ''' propagate to the handler in Post.
    ''' </summary>
    Private Function FillImageParameters(ByRef LocalImagePath As String, ByRef ImageCaption As String, ByRef params As Dictionary(Of String, Object)) As Boolean
        ___PSDebug.Append("Start " & System.Reflection.MethodBase.GetCurrentMethod().Name, DebugMode.Normal, DebugIndent.Indent)

        FillImageParameters = True
        Dim destFrm As ImageFormat = Nothing
        Dim Media As New FacebookMediaStream
        Dim ConvertedFile As String = ""

        ' BMP input is saved as JPEG, so the MIME type follows the output format rather than the
        ' source file.
        Select Case Right(LocalImagePath.ToUpper, 4)
            Case ".JPG"
                destFrm = ImageFormat.Jpeg
                Media.ContentType = "image/jpeg"
            Case ".PNG"
                destFrm = ImageFormat.Png
                Media.ContentType = "image/png"
            Case ".GIF"
                destFrm = ImageFormat.Gif
                Media.ContentType = "image/gif"
            Case ".BMP"
                destFrm = ImageFormat.Jpeg
                Media.ContentType = "image/jpeg"
            Case Else
                FillImageParameters = False
                ___PSDebug.Append("Unsupported image format (" & LocalImagePath & ")")
        End Select
        If FillImageParameters Then
            Dim newImage As Image = Image.FromFile(LocalImagePath)
            ' Scale image
            If newImage.Height > FB_MAX_IMG_SIZE Or newImage.Width > FB_MAX_IMG_SIZE Then
                ' Each ratio stays 1 for a side within the limit, and the smaller ratio is used so
                ' both sides fit while the aspect ratio is kept. Example: 1920x1080 gives wRatio
                ' 0.5 and hRatio about 0.889, so 0.5 is used and the result is 960x540.
                Dim wRatio As Double = 1
                Dim hRatio As Double = 1
                Dim usedRatio As Double
                If newImage.Width > FB_MAX_IMG_SIZE Then
                    wRatio = FB_MAX_IMG_SIZE / newImage.Width
                End If
                If newImage.Height > FB_MAX_IMG_SIZE Then
                    hRatio = FB_MAX_IMG_SIZE / newImage.Height
                End If

                If wRatio < hRatio Then
                    usedRatio = wRatio
                Else
                    usedRatio = hRatio
                End If
                ___PSDebug.Append("Scaling image to " & Int(newImage.Width * usedRatio) & "x" & Int(newImage.Height * usedRatio))
                Dim fullImage As Image = newImage
                ' The abort callback is a required argument of GetThumbnailImage.
                newImage = newImage.GetThumbnailImage(CInt(newImage.Width * usedRatio), CInt(newImage.Height * usedRatio), AddressOf ThumbAbort, IntPtr.Zero)
                ' Releases the source file and the full-size bitmap.
                fullImage.Dispose()

            End If


            ' Builds the temp path from the temp folder plus "img" and the source extension,
            ' adding a separator when the folder path lacks one. Example: photo.BMP becomes
            ' img.BMP in the temp folder, holding JPEG data.
            ConvertedFile = Path.GetTempPath
            If Not ConvertedFile.EndsWith(System.IO.Path.DirectorySeparatorChar) Then ConvertedFile &= System.IO.Path.DirectorySeparatorChar
            ConvertedFile &= "img" & My.Computer.FileSystem.GetFileInfo(LocalImagePath).Extension

            ' Saving in destFrm is the step that converts BMP to JPEG.
            newImage.Save(ConvertedFile, destFrm)
            _TempFiles.Add(ConvertedFile)

            ___PSDebug.Append("Reading file " & LocalImagePath)

            ' The upload keeps the original file name, not the temp file's name.
            Media.FileName = Path.GetFileName(LocalImagePath)
            ' Read into memory so no handle stays open on the temp file, which the next upload of
            ' this extension overwrites and Close deletes.
            Media.SetValue(New MemoryStream(File.ReadAllBytes(ConvertedFile)))
            params.Add("source", Media)
            ' Width and height are those of the saved image, after any scaling.
            params.Add("width", newImage.Width)
            params.Add("height", newImage.Height)
            newImage.Dispose()

        End If
        ___PSDebug.Append("Finish " & System.Reflection.MethodBase.GetCurrentMethod().Name, DebugMode.Normal, DebugIndent.Outdent)

    End Function
    Private Function ThumbAbort() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns "0" until a page post succeeds or a value is read from the registry.
    ''' </summary>
    Public ReadOnly Property LastPageID As String
        Get
            Return CStr(_LastPageID)
        End Get
    End Property

    ''' <summary>
    ''' Stores the user token, its expiry as date text, the last page ID, and each page as four
    ''' values named Page.N.*, with N starting at 1. Dates are written as current-culture text,
    ''' which ReadRegistryTokens parses back with Date.TryParse.
    ''' </summary>
    Private Sub WriteRegistryTokens()
        ___PSDebug.EnterMethod(String.Format("UserAccessToken expires:{0} local, LastPageID:{1}", _UserTokenExpiryDateUtc.ToLocalTime, _LastPageID))
        My.Computer.Registry.SetValue(_AuthRegKey, "UserAccessToken", UserAccessToken & "")
        My.Computer.Registry.SetValue(_AuthRegKey, "UserAccessTokenExpires", _UserTokenExpiryDateUtc & "")
        My.Computer.Registry.SetValue(_AuthRegKey, "LastPageID", _LastPageID)
        For No = 0 To _UserPages.Count - 1
            My.Computer.Registry.SetValue(_AuthRegKey, $"Page.{No + 1}.AccessToken", _UserPages.Item(No).AccessToken)
            My.Computer.Registry.SetValue(_AuthRegKey, $"Page.{No + 1}.ID", _UserPages.Item(No).PageId)
            My.Computer.Registry.SetValue(_AuthRegKey, $"Page.{No + 1}.Name", _UserPages.Item(No).PageName)
            My.Computer.Registry.SetValue(_AuthRegKey, $"Page.{No + 1}.AccessTokenExpiresUtc", _UserPages.Item(No).ExpiryDateUtc.ToString)
        Next
        ___PSDebug.ExitMethod()
    End Sub
    ''' <summary>
    ''' Reads the user token and its expiry, falling back to the older AccessToken and
    ''' AccessTokenExpires names when the new ones are empty. It then loads up to MAX_PAGE_TOKENS
    ''' page slots and keeps a slot only if its ID is non-blank. A page expiry that cannot be parsed
    ''' becomes Date.MinValue, because TryParse overwrites its output on failure, so that page reads
    ''' as expired.
    ''' </summary>
    Private Sub ReadRegistryTokens()
        ___PSDebug.EnterMethod()
        UserAccessToken = CStr(My.Computer.Registry.GetValue(_AuthRegKey, "UserAccessToken", ""))
        If String.IsNullOrWhiteSpace(UserAccessToken) Then UserAccessToken = CStr(My.Computer.Registry.GetValue(_AuthRegKey, "AccessToken", ""))
        Dim expiryDate As Date
        Dim expiryText As String = CStr(My.Computer.Registry.GetValue(_AuthRegKey, "UserAccessTokenExpires", ""))
        If String.IsNullOrWhiteSpace(expiryText) Then expiryText = CStr(My.Computer.Registry.GetValue(_AuthRegKey, "AccessTokenExpires", Date.MinValue))
        If Date.TryParse(expiryText, expiryDate) Then
            ' A missing value becomes Date.MinValue through the fallback default. Text that fails
            ' to parse keeps the construction-time value. In both cases the token reads as
            ' expired.
            _UserTokenExpiryDateUtc = expiryDate
        End If
        ' Read Pages
        For No = 1 To MAX_PAGE_TOKENS
            Dim pageToken As Object = My.Computer.Registry.GetValue(_AuthRegKey, $"Page.{No}.AccessToken", "")
            Dim pageId As Object = My.Computer.Registry.GetValue(_AuthRegKey, $"Page.{No}.ID", "")
            Dim pageName As Object = My.Computer.Registry.GetValue(_AuthRegKey, $"Page.{No}.Name", "")
            Dim pageExpiresUtc As Date = Now.Subtract(TimeSpan.FromDays(1)).ToUniversalTime
            Date.TryParse(CStr(My.Computer.Registry.GetValue(_AuthRegKey, $"Page.{No}.AccessTokenExpiresUtc", Date.Now.ToUniversalTime)), pageExpiresUtc)
            If Not String.IsNullOrWhiteSpace(pageId & "") Then
                _UserPages.Add(New FacebookPageDescriptor With {.AccessToken = CStr(pageToken), .PageName = CStr(pageName), .PageId = CStr(pageId), .ExpiryDateUtc = pageExpiresUtc})
                ___PSDebug.Append($"Found access token for page id {pageId}, pagename {pageName}, expiry date {pageExpiresUtc}")
            End If
        Next
        ' Val returns 0 for a non-numeric value, so a damaged entry does not throw here.
        _LastPageID = CLng(Val(My.Computer.Registry.GetValue(_AuthRegKey, "LastPageID", 0)))
        ___PSDebug.ExitMethod(DebugMode.Normal, $"UserAccessToken present: {Not String.IsNullOrWhiteSpace(UserAccessToken)}, Expires: {expiryDate.ToString}")
    End Sub

    ''' <summary>
    ''' The setter prefixes the value with a fixed HKEY_CURRENT_USER path, so callers pass only the
    ''' last segment. The getter returns the full path.
    ''' </summary>
    Public Property AuthRegKey As String
        Get
            Return _AuthRegKey
        End Get
        Set(value As String)
            _AuthRegKey = "HKEY_CURRENT_USER\Software\PrinoVik\Utils\Facebook\" & value
            ___PSDebug.Append("Set AuthRegKey - " & _AuthRegKey)

        End Set
    End Property

    ''' <summary>
    ''' Saves tokens first, then deletes the temp images, ignoring any file that cannot be deleted.
    ''' Tokens refreshed during the session are written only here, so call it once when done.
    ''' </summary>
    Public Sub Close()
        WriteRegistryTokens()

        If _TempFiles IsNot Nothing Then
            For Each tempfile As String In _TempFiles
                Try
                    System.IO.File.Delete(tempfile)
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub
End Class
