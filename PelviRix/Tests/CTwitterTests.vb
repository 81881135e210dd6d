' CTwitter's jobs and the rules they rest on, run in this process against the stand-in server; a
' second thread plays the user at the authorisation window.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports CefSharp.WinForms
Imports Microsoft.Win32

''' <summary>
''' The class shares one ServerFixture with the other "server" collection classes, so the server's
''' printed lines pile up across tests.
''' </summary>
<Collection("server")>
Public Class CTwitterTests

    Private ReadOnly _Server As ServerFixture

    Public Sub New(server As ServerFixture)
        _Server = server
    End Sub

    ''' <summary>
    ''' The user: waits for the authorisation window, types the PIN its page shows, and confirms or
    ''' cancels. Stop ends the wait and tells how many windows were answered.
    ''' </summary>
    Private Class PinUser

        ''' <summary>
        ''' Stop sets this on the test thread and the user thread's loop reads it; Stop's pause
        ''' gives the loop time to see it.
        ''' </summary>
        Private _Stopped As Boolean
        Private _Answered As Integer

        Public Sub New(cancel As Boolean)
            ' Polls every 100 ms for a visible frmBrowser. All control access is marshalled to the
            ' form's UI thread with Invoke.
            Dim user As New Thread(Sub()
                                       While Not _Stopped
                                           Dim form = Application.OpenForms.OfType(Of PelviRix.frmBrowser).FirstOrDefault(Function(window) window.Visible)
                                           If form IsNot Nothing Then
                                               form.Invoke(Sub()
                                                               ' The text of the browser's first child control is
                                                               ' taken as the page text. The PIN is the first
                                                               ' standalone run of exactly seven digits in it, or
                                                               ' empty if none matches.
                                                               Dim page As String = form.Controls.OfType(Of ChromiumWebBrowser).Single.Controls(0).Text
                                                               form.txtPIN.Text = Regex.Match(page, "\b\d{7}\b").Value
                                                               If cancel Then form.btnCancel.PerformClick() Else form.btnOK.PerformClick()
                                                           End Sub)
                                               ' Counted after Invoke returns. The count stays at
                                               ' one per window only if the window is no longer
                                               ' visible by the next poll 100 ms later.
                                               _Answered += 1
                                           End If
                                           Thread.Sleep(100)
                                       End While
                                   End Sub) With {.IsBackground = True}
            user.Start()
        End Sub

        ''' <summary>
        ''' Sets the flag, then waits 150 ms, longer than one 100 ms poll, so the loop has normally
        ''' finished before the count is read.
        ''' </summary>
        Public Function [Stop]() As Integer
            _Stopped = True
            Thread.Sleep(150)
            Return _Answered
        End Function

    End Class

    Private Function NewTwitter(key As String) As PelviRix.CTwitter
        ' Only the key matters here: it chooses the registry slot that the tokens are read from
        ' and written to.
        Return New PelviRix.CTwitter With {.ConsumerKey = "key", .ConsumerSecret = "secret", .AuthRegKey = key}
    End Function

    Private Function SignedIn() As PelviRix.CTwitter
        ' A new GUID key has no stored tokens, so Initialise must go through the PIN window.
        Dim twitter = NewTwitter(Guid.NewGuid.ToString("N"))
        ' The user thread starts before Initialise, because Initialise waits until the window is
        ' answered.
        Dim user As New PinUser(False)
        Assert.True(twitter.Initialise, twitter.LastError)
        user.Stop()
        Return twitter
    End Function

    <Fact>
    Public Sub SignInTakesThePinOnceThenUsesTheStoredTokens()
        ' Both instances use the same key, so the second one reads the tokens the first one
        ' stored.
        Dim key As String = Guid.NewGuid.ToString("N")
        Dim user As New PinUser(False)

        Dim first As Boolean = NewTwitter(key).Initialise
        Dim afterFirst As Integer = user.Stop
        ' Read between the runs so the forced sign-in can be shown to replace it.
        Dim stored = Registry.GetValue("HKEY_CURRENT_USER\Software\PrinoVik\Utils\Tweeter\" & key, "OAuthToken", "")
        user = New PinUser(False)
        Dim later = NewTwitter(key)
        Dim second As Boolean = later.Initialise
        Dim afterSecond As Integer = user.Stop
        user = New PinUser(False)
        ' Authorise(True) asks for a new PIN even though tokens are stored. The asserts expect one
        ' answered window and a changed OAuthToken.
        Dim forced As Boolean = later.Authorise(True)

        Assert.True(first)
        Assert.Equal(1, afterFirst)
        Assert.False(String.IsNullOrEmpty(CStr(stored)))
        Assert.True(second)
        ' No answered window proves that the second Initialise signed in from the stored tokens
        ' alone.
        Assert.Equal(0, afterSecond)
        Assert.True(forced)
        Assert.Equal(1, user.Stop)
        Assert.NotEqual(stored, Registry.GetValue("HKEY_CURRENT_USER\Software\PrinoVik\Utils\Tweeter\" & key, "OAuthToken", ""))
    End Sub

    <Fact>
    Public Sub CancelledSignInFailsWithLastError()
        Dim twitter = NewTwitter(Guid.NewGuid.ToString("N"))
        Dim user As New PinUser(True)

        Dim signedIn As Boolean = twitter.Initialise
        user.Stop()

        Assert.False(signedIn)
        ' Cancelling in the window makes Initialise return False with this exact message.
        Assert.Equal("Invalid request token or PIN.", twitter.LastError)
    End Sub

    <Fact>
    Public Sub PostedTweetIsTheLatest()
        Dim twitter = SignedIn()
        Dim text As String = "On air at " & Guid.NewGuid.ToString("N")

        Assert.True(twitter.PostTweet(text))
        Dim latest = twitter.GetLatestTweet("station")

        Assert.Equal(text, latest.Text)
        Assert.Equal(PelviRix.CTwitter.enTweetStatus.OK, latest.Status)
        ' Printed(0) covers every line the shared server has printed, so the match relies on the
        ' GUID that ends this test's text.
        Assert.Contains(_Server.Printed(0), Function(line) line.EndsWith($"by station: ""{text}"""))
    End Sub

    <Fact>
    Public Sub PostWithATokenTheServerNeverIssuedFails()
        Dim key As String = Guid.NewGuid.ToString("N")
        ' Writes tokens straight into this key's slot, so Initialise succeeds without a PIN and
        ' the server rejects them only when posting.
        Registry.SetValue("HKEY_CURRENT_USER\Software\PrinoVik\Utils\Tweeter\" & key, "OAuthToken", "forged")
        Registry.SetValue("HKEY_CURRENT_USER\Software\PrinoVik\Utils\Tweeter\" & key, "AccessToken", "forged")
        Dim twitter = NewTwitter(key)
        Assert.True(twitter.Initialise)

        Assert.False(twitter.PostTweet("Never lands"))
        Assert.Equal("Invalid or expired token.", twitter.LastError)
    End Sub

    <Fact>
    Public Sub TweetsSinceAnIdComeOldestFirstWithTheirFirstPhoto()
        Dim twitter = SignedIn()

        ' Data: 100 "Old news" and 101 "With photo" by station, 102 "Not ours" by other. Since
        ' "100", only 101 is expected: 100 itself and the other user's tweet are left out.
        Dim tweets = twitter.GetTweetsSinceID("station", "100")
        ' A since ID that is not a number is still accepted, and the first result is then tweet
        ' 100, so no lower bound applies.
        Dim all = twitter.GetTweetsSinceID("station", "not a number")

        Assert.Equal("101", tweets(0).ID)
        Assert.Equal("With photo", tweets(0).Text)
        Assert.True(File.Exists(tweets(0).LocalImagePath))
        Assert.EndsWith(".png", tweets(0).LocalImagePath)
        ' Compares the IDs with a numerically sorted copy, as Long so that text ordering cannot
        ' hide a wrong order, to check that tweets come oldest first.
        Assert.Equal(tweets.Select(Function(tweet) CLng(tweet.ID)).OrderBy(Function(id) id), tweets.Select(Function(tweet) CLng(tweet.ID)))
        Assert.DoesNotContain(tweets, Function(tweet) tweet.Text = "Not ours" OrElse tweet.ID = "100")
        Assert.Equal("Old news", all(0).Text)
    End Sub

    <Fact>
    Public Sub GetImageKeepsTheUrlsExtensionAndRefusesOthers()
        ' GetImage needs no sign-in, so a bare instance is used.
        Dim twitter As New PelviRix.CTwitter
        ' Copying the PNG under a .jpeg name shows that the saved extension comes from the URL and
        ' not from the file's content.
        File.Copy(Path.Combine(_Server.Folder, "p1.png"), Path.Combine(_Server.Folder, "p2.jpeg"), True)

        Dim jpeg As String = twitter.GetImage(_Server.Url & "pbs.twimg.com/media/p2.jpeg")

        Assert.EndsWith(".jpeg", jpeg)
        Assert.Equal(File.ReadAllBytes(Path.Combine(_Server.Folder, "p2.jpeg")), File.ReadAllBytes(jpeg))
        ' An extension that is not allowed, or a URL with a query string, yields "" instead of a
        ' path.
        Assert.Equal("", twitter.GetImage(_Server.Url & "pbs.twimg.com/media/p1.txt"))
        Assert.Equal("", twitter.GetImage(_Server.Url & "pbs.twimg.com/media/p1.png?size=large"))
    End Sub

End Class
