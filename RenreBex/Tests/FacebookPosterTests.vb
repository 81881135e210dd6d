' The rules FacebookPoster's jobs rest on, run in this process against the stand-in server.
Imports System.Net
Imports Microsoft.Win32

<Collection("server")>
Public Class FacebookPosterTests

    Private ReadOnly _Server As ServerFixture
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty registry slot.
    ''' </summary>
    Private ReadOnly _Key As String = Guid.NewGuid.ToString("N")

    Public Sub New(server As ServerFixture)
        _Server = server
    End Sub

    ''' <summary>
    ''' Pages are stored as Page.1, Page.2 and so on, with the expiry kept as text from
    ''' Date.ToString.
    ''' </summary>
    Private Sub StorePage(number As Integer, id As String, token As String, expiresUtc As Date)
        Dim key As String = "HKEY_CURRENT_USER\Software\PrinoVik\Utils\Facebook\" & _Key
        Registry.SetValue(key, $"Page.{number}.ID", id)
        Registry.SetValue(key, $"Page.{number}.AccessToken", token)
        Registry.SetValue(key, $"Page.{number}.AccessTokenExpiresUtc", expiresUtc.ToString)
    End Sub

    Private Function NewPoster() As FacebookPoster
        ' Initialise reads whatever is stored under the key, so pages stored before this call are
        ' visible to the poster.
        Dim poster As New FacebookPoster With {.AuthRegKey = _Key}
        poster.Initialise()
        Return poster
    End Function

    ''' <summary>
    ''' Signs in as the login dialog does, exchanges the token and fetches the pages.
    ''' </summary>
    Private Function SignedIn() As FacebookPoster
        ' Redirects are off, so the short-lived token is taken from the Location header: the part
        ' after "#", its first "&" piece, without "access_token=".
        Dim request = CType(WebRequest.Create(_Server.Url & "www.facebook.com/dialog/oauth?redirect_uri=https://www.facebook.com/connect/login_success.html"), HttpWebRequest)
        request.AllowAutoRedirect = False
        Dim shortToken As String
        Using response = request.GetResponse
            shortToken = response.Headers("Location").Split("#"c)(1).Split("&"c)(0).Substring("access_token=".Length)
        End Using
        Dim poster As FacebookPoster = NewPoster()
        ' The short token is swapped for a long-lived user token before the pages are fetched.
        poster.GetLongLivedToken(shortToken)
        Assert.True(poster.AcquirePages)
        Return poster
    End Function

    <Fact>
    Public Sub PageTokenIsValidOnlyForAKnownUnexpiredPage()
        StorePage(1, "1001", "t1", Date.UtcNow.AddDays(5))
        StorePage(2, "1002", "t2", Date.UtcNow.AddDays(-1))

        Dim poster As FacebookPoster = NewPoster()

        ' Page 1001 expires in five days, 1002 expired yesterday, 5555 was never stored, and 0 is
        ' not a page.
        Assert.True(poster.HasValidPageToken(1001))
        Assert.False(poster.HasValidPageToken(1002))
        Assert.False(poster.HasValidPageToken(5555))
        Assert.False(poster.HasValidPageToken(0))
    End Sub

    <Fact>
    Public Sub AcquirePagesRenewsTokensAddsNewPagesAndDropsLostOnes()
        Dim kept As Date = Date.UtcNow.AddDays(10)
        StorePage(1, "1001", "old", kept)
        StorePage(2, "9999", "gone", kept)

        ' Stored are 1001, which the server knows, and 9999, which it does not. After sign-in the
        ' list holds the server's two pages: 9999 is dropped and 1002 is added.
        Dim pages = SignedIn().UserPages

        Assert.Equal({"1001", "1002"}, pages.Select(Function(page) page.PageId).OrderBy(Function(id) id))
        Dim first = pages.Single(Function(page) page.PageId = "1001")
        ' The token is renewed, but the stored expiry is kept, within two seconds to allow for its
        ' trip through text.
        Assert.NotEqual("old", first.AccessToken)
        Assert.Equal("Station Page", first.PageName)
        Assert.True(Math.Abs((first.ExpiryDateUtc - kept).TotalSeconds) < 2)
        ' A newly added page gets an expiry more than 59 days ahead.
        Assert.True(pages.Single(Function(page) page.PageId = "1002").ExpiryDateUtc > Date.UtcNow.AddDays(59))
    End Sub

    <Fact>
    Public Sub PostUsesThePageTokenForAStoredPageAndTheUserTokenOtherwise()
        Dim poster As FacebookPoster = SignedIn()
        ' The line count is taken before posting, so Printed(start) holds only this test's lines.
        Dim start As Integer = _Server.Count

        ' Page 1001 has a stored token; 0 posts to the user's wall; 5555 is unknown and the
        ' server's error lands in LastError; empty text with no image fails.
        Assert.True(poster.Post("To page", "", 1001))
        Assert.True(poster.Post("To wall", "", 0))
        Assert.False(poster.Post("To unknown", "", 5555))
        Assert.False(poster.Post("", "", 0))

        Assert.Contains("Object with ID '5555' does not exist", poster.LastError)
        ' Only two feed lines appear, so the unknown page and the empty post never reached the
        ' feed.
        Assert.Equal({"FACEBOOK feed to 1001: message=""To page""", "FACEBOOK feed to wall: message=""To wall"""},
                     _Server.Printed(start).Where(Function(line) line.Contains("feed")))
    End Sub

    <Fact>
    Public Sub PhotosAreScaledToFitAndSentInTheirFormat()
        Dim poster As FacebookPoster = SignedIn()
        Dim start As Integer = _Server.Count

        ' Worked sizes, with the longest side fitted to 960: 1200x900 becomes 960x720 and 500x1500
        ' becomes 320x960, while 300x200 is kept as it is. The TIFF is refused and prints no photo
        ' line.
        Assert.True(poster.Post("Jpeg", _Server.Picture(".JPG", 1200, 900, Drawing.Imaging.ImageFormat.Jpeg), 1002))
        Assert.True(poster.Post("Png", _Server.Picture(".png", 500, 1500, Drawing.Imaging.ImageFormat.Png), 1002))
        Assert.True(poster.Post("Gif", _Server.Picture(".gif", 300, 200, Drawing.Imaging.ImageFormat.Gif), 0))
        Assert.False(poster.Post("Tiff", _Server.Picture(".tif", 30, 20, Drawing.Imaging.ImageFormat.Tiff), 0))

        Dim photos = _Server.Printed(start).Where(Function(line) line.Contains("photo to")).ToList
        Assert.Equal(3, photos.Count)
        Assert.Matches("^FACEBOOK photo to 1002: caption=""Jpeg"" .* size=960x720 type=image/jpeg$", photos(0))
        Assert.Matches("^FACEBOOK photo to 1002: caption=""Png"" .* size=320x960 type=image/png$", photos(1))
        Assert.Matches("^FACEBOOK photo to wall: caption=""Gif"" .* size=300x200 type=image/gif$", photos(2))
    End Sub

    <Fact>
    Public Sub SignInWindowShownBeforeItsLoadCanBeClosed()
        Using signIn As New frmFacebookBrowser
            ' Closing from Shown checks that a window closed right after it appears still counts
            ' as cancelled.
            AddHandler signIn.Shown, Sub() signIn.Close()

            signIn.ShowForm()

            Assert.True(signIn.Cancelled)
        End Using
    End Sub

    <Fact>
    Public Sub CloseStoresWhatTheNextInitialiseReads()
        Dim poster As FacebookPoster = SignedIn()
        ' Posting to 1002 makes it the last page, which Close must store.
        Assert.True(poster.Post("Remember me", "", 1002))

        ' The new poster uses the same key, so its Initialise reads back what Close wrote.
        poster.Close()
        Dim later As FacebookPoster = NewPoster()

        Assert.Equal(poster.UserAccessToken, later.UserAccessToken)
        ' A two-second tolerance allows for the expiry's trip through text.
        Assert.True(Math.Abs((poster.AuthTokenExpiryDateUtc - later.AuthTokenExpiryDateUtc).TotalSeconds) < 2)
        Assert.Equal("1002", later.LastPageID)
        Assert.Equal(poster.UserPages.Select(Function(page) page.PageId & page.PageName & page.AccessToken),
                     later.UserPages.Select(Function(page) page.PageId & page.PageName & page.AccessToken))
    End Sub

End Class
