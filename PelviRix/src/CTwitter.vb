' Wraps LinqToTwitter so a desktop user can authorise by PIN, post status updates and read a
' user's home-timeline tweets, downloading the first photo of each into the temp folder.
' Initialise reads saved tokens from the registry and builds a PinAuthorizer holding them. It then
' calls Authorise, which shows frmBrowser for approval and PIN entry if the authoriser is not yet
' authorised, then writes the resulting tokens back to the registry. ConsumerKey, ConsumerSecret
' and AuthRegKey must be set before Initialise, because CreateAuthoriser and the registry calls
' read them then. Each API method builds a fresh TwitterContext from the shared authoriser, and
' most failures are caught and their message kept for LastError instead of being thrown.
Imports LinqToTwitter

Public Class CTwitter

    Public Enum enTweetStatus
        OK
        Failed
    End Enum

    ''' <summary>
    ''' One tweet as handed to callers. Status starts as Failed and only GetLatestTweet sets it to
    ''' OK; ID and LocalImagePath are filled only by GetTweetsSinceID.
    ''' </summary>
    Public Class QuareraTweet

        Protected Friend ID As String
        Protected Friend User As String
        Protected Friend DateCreated As Date
        Protected Friend Text As String
        Protected Friend LocalImagePath As String
        Protected Friend Status As enTweetStatus = enTweetStatus.Failed

    End Class

    Private Const C_TWITTER_BASEURL As String = "https://api.twitter.com/1/"
    Private Const C_TWITTER_SEARCHURL As String = "https://search.twitter.com/"

    ''' <summary>
    ''' In-memory credentials. The two tokens come from the registry in ReadRegAccessTokens and from
    ''' the authoriser after Authorise; the consumer pair comes only from the properties.
    ''' </summary>
    Private mstrConsumerKey As String = ""
    Private mstrConsumerSecret As String = ""
    Private mstrAuthRegKey As String = ""
    Private mstrAccessToken As String = ""
    Private mstrOAuthToken As String = ""

    ''' <summary>
    ''' Message of the most recent caught failure. Each catch clears it before appending, so it
    ''' holds one message, not a history.
    ''' </summary>
    Private msLastError As New System.Text.StringBuilder("")

    Private mbGetImages As Boolean = False

    ''' <summary>
    ''' Shared by every TwitterContext the methods create; CreateAuthoriser replaces it, so contexts
    ''' made afterwards use the new credentials.
    ''' </summary>
    Private mTwitterAuthoriser As PinAuthorizer
    Private mTwitterContext As TwitterContext

    ''' <summary>
    ''' Created in Initialise before CreateAuthoriser, and read by the authoriser's delegates when
    ''' the PIN flow runs.
    ''' </summary>
    Private mfrmBrowser As frmBrowser
    Private mbSilentMode As Boolean = False

#Region "PUBLIC METHODS"

    ''' <summary>
    ''' strTweet is passed ByRef but never changed. A new context is built per call so it always
    ''' uses the current authoriser.
    ''' </summary>
    Public Function PostTweet(ByRef strTweet As String) As Boolean

        ___PSDebug.Append("Start CTwitter.PostTweet: " & strTweet, DebugMode.Normal, DebugIndent.Indent)

        Try

            'req update 
            mTwitterContext = New TwitterContext(mTwitterAuthoriser)

            mTwitterContext.UpdateStatus(strTweet)

            ___PSDebug.Append("Tweet posted", DebugMode.Normal, DebugIndent.None)
            PostTweet = True

        Catch ex As Exception

            ' Exceptions carrying this one HResult are reported as a successful post and leave
            ' LastError untouched; any other exception is recorded and returns False.
            If ex.HResult <> -2146233079 Then

                msLastError.Clear()
                msLastError.Append(ex.Message)
                ___PSDebug.AppendException(DebugMode.Normal, ex)

                PostTweet = False

            Else
                PostTweet = True

            End If

        End Try

        ___PSDebug.Append("Finish CTwitter.PostTweet", DebugMode.Normal, DebugIndent.Outdent)

    End Function

    ''' <summary>
    ''' Returns Nothing only if the failure happens before Tweet is created. An empty or failed
    ''' query still returns an object whose Status is Failed, so callers should check Status.
    ''' </summary>
    Public Function GetLatestTweet(ByVal UserName As String) As QuareraTweet

        ___PSDebug.Append("Start CTwitter.GetLatestTweet for " & UserName, DebugMode.Normal, DebugIndent.Indent)

        Dim Tweet As QuareraTweet = Nothing

        Try

            mTwitterContext = New TwitterContext(mTwitterAuthoriser)

            ' The query is deferred: nothing is sent until the For Each enumerates it, so API
            ' errors surface inside the loop and land in the catch below. If more than one status
            ' came back, the fields of the last one win.
            Dim recenttweets = From tw In mTwitterContext.Status
                               Where tw.Type = StatusType.Home And
                               tw.Count = 1 And
                               tw.ScreenName = UserName And
                               tw.IncludeEntities = True And
                               tw.IncludeRetweets = True

            Tweet = New QuareraTweet

            For Each recentTweet In recenttweets

                Tweet.DateCreated = recentTweet.CreatedAt
                Tweet.Text = recentTweet.Text
                Tweet.User = recentTweet.ScreenName
                Tweet.Status = enTweetStatus.OK

                ___PSDebug.Append("Got Tweet : " & Tweet.Text, DebugMode.Normal, DebugIndent.None)

            Next

        Catch ex As Exception

            msLastError.Clear()
            msLastError.Append(ex.Message)

            ___PSDebug.Append("Error getting Tweet : " & ex.Message, DebugMode.Normal, DebugIndent.None)

        End Try

        ___PSDebug.Append("Finish CTwitter.GetLatestTweet", DebugMode.Normal, DebugIndent.Outdent)

        Return Tweet

    End Function

    ''' <summary>
    ''' Always returns a list, possibly empty. If enumeration fails partway, the tweets already
    ''' added are still returned, with the message in LastError.
    ''' </summary>
    Public Function GetTweetsSinceID(ByVal UserName As String, ByVal TweetID As String) As List(Of QuareraTweet)

        ___PSDebug.Append("Start CTwitter.GetTweetsSinceID for " & UserName, DebugMode.Normal, DebugIndent.Indent)

        Dim Tweets As New List(Of QuareraTweet)

        Try

            ___PSDebug.Append("Creating context", DebugMode.Normal, DebugIndent.None)

            mTwitterContext = New TwitterContext(mTwitterAuthoriser)

            Dim SinceID As Decimal
            ' An empty or non-numeric ID becomes 0, so the StatusID > 0 filter asks for every
            ' available tweet. For example, "abc" gives 0, while "1500" returns only tweets with a
            ' higher ID.
            If Not Decimal.TryParse(TweetID, SinceID) Then
                SinceID = 0
            End If

            ___PSDebug.Append("Retrieving Tweets", DebugMode.Normal, DebugIndent.None)

            ' Ordered by CreatedAt ascending, so the list runs oldest first.
            Dim response As TwitterQueryable(Of Status) =
                From tw In mTwitterContext.Status
                Where tw.Type = StatusType.Home And
                tw.IncludeRetweets = True And
                tw.IncludeEntities = True And
                tw.ScreenName = UserName And
                tw.StatusID > SinceID
                Order By tw.CreatedAt

            Dim newTweet As QuareraTweet
            Dim TweetMedia As List(Of LinqToTwitter.MediaEntity)

            ___PSDebug.Append("Enumerating Tweets", DebugMode.Normal, DebugIndent.None)

            For Each Tweet In response

                newTweet = New QuareraTweet
                newTweet.DateCreated = Tweet.CreatedAt
                newTweet.Text = Tweet.Text
                newTweet.User = Tweet.ScreenName
                newTweet.ID = Tweet.StatusID

                ___PSDebug.Append("Got Tweet : " & newTweet.Text, DebugMode.Normal, DebugIndent.None)

                ___PSDebug.Append("Enumerating Media URLs", DebugMode.Normal, DebugIndent.None)

                ' Only the first entity whose Type is "photo", in any letter case, is downloaded.
                ' GetImage returns "" for an unsupported extension or a failed download, so
                ' LocalImagePath may stay empty or be "".
                TweetMedia = Tweet.Entities.MediaEntities
                For Each Media In TweetMedia

                    If Media.Type.ToUpper = "PHOTO" Then
                        newTweet.LocalImagePath = GetImage(Media.MediaUrl)
                        ___PSDebug.Append("Found image : " & newTweet.LocalImagePath, DebugMode.Normal, DebugIndent.None)
                        Exit For
                    End If

                Next

                Tweets.Add(newTweet)

            Next

        Catch ex As Exception

            msLastError.Clear()
            msLastError.Append(ex.Message)

            ___PSDebug.Append("Error getting Tweets : " & ex.Message, DebugMode.Normal, DebugIndent.None)

        End Try

        ___PSDebug.Append("Finish CTwitter.GetTweetsSinceID", DebugMode.Normal, DebugIndent.Outdent)

        Return Tweets

    End Function

    ''' <summary>
    ''' mstrAuthRegKey must already hold a full key path with a valid root, which the AuthRegKey
    ''' setter supplies; SetValue creates the key if it is missing.
    ''' </summary>
    Private Sub WriteRegAccessTokens()

        ___PSDebug.Append("Start CTwitter.WriteRegAccessTokens", DebugMode.Normal, DebugIndent.Indent)

        My.Computer.Registry.SetValue(mstrAuthRegKey, "AccessToken", mstrAccessToken)
        My.Computer.Registry.SetValue(mstrAuthRegKey, "OAuthToken", mstrOAuthToken)

        ___PSDebug.Append("Finish CTwitter.WriteRegAccessTokens", DebugMode.Normal, DebugIndent.Outdent)

    End Sub

    ''' <summary>
    ''' GetValue gives "" when the value is absent, but Nothing when the key itself does not exist,
    ''' so the tokens can end up Nothing.
    ''' </summary>
    Private Sub ReadRegAccessTokens()

        ___PSDebug.Append("Start CTwitter.ReadRegAccessTokens", DebugMode.Normal, DebugIndent.Indent)

        mstrAccessToken = My.Computer.Registry.GetValue(mstrAuthRegKey, "AccessToken", "")
        mstrOAuthToken = My.Computer.Registry.GetValue(mstrAuthRegKey, "OAuthToken", "")

        ___PSDebug.Append("Finish CTwitter.ReadRegAccessTokens", DebugMode.Normal, DebugIndent.Outdent)

    End Sub

    ''' <summary>
    ''' MediaURL is ByRef but never changed. Returns "" for an empty URL, an unsupported extension
    ''' or a failed download; otherwise it returns the full path of the downloaded file in the temp
    ''' folder.
    ''' </summary>
    Public Function GetImage(ByRef MediaURL As String) As String

        If String.IsNullOrEmpty(MediaURL) Then Return ""

        ___PSDebug.Append("Start CTwitter.GetImage (" & MediaURL & ")", DebugMode.Normal, DebugIndent.Indent)

        Dim SupportedFiles As New List(Of String)

        SupportedFiles.Add(".gif")
        SupportedFiles.Add(".bmp")
        SupportedFiles.Add(".jpg")
        SupportedFiles.Add(".jpeg")
        SupportedFiles.Add(".png")

        Dim bOK As Boolean = False

        For i As Integer = 0 To SupportedFiles.Count - 1
            ' The test is case-insensitive and looks only at the end of the URL. "…/A.PNG" passes,
            ' but "…/a.png?size=large" is rejected.
            If MediaURL.ToLower.EndsWith(SupportedFiles(i)) Then
                bOK = True
                Exit For
            End If
        Next

        If Not bOK Then

            ___PSDebug.Append("Finish CTwitter.GetImage (Unsupported file extension)", DebugMode.Normal, DebugIndent.Outdent)
            Return ""

        End If

        Dim wc As New Net.WebClient
        ' GetTempFileName already creates an empty .tmp file on disk, which DownloadFile then
        ' overwrites.
        Dim sTempFileName As String = My.Computer.FileSystem.GetTempFileName
        Dim sLocalPath As String

        Try

            ___PSDebug.Append("Downloading to " & sTempFileName, DebugMode.Normal, DebugIndent.None)

            wc.DownloadFile(MediaURL, sTempFileName)

            ___PSDebug.Append("Downloaded OK", DebugMode.Normal, DebugIndent.None)

            Dim NewFileName As String = My.Computer.FileSystem.GetFileInfo(sTempFileName).Name
            ' This swaps the temp name's ".tmp" for the URL's extension. For example, "tmp1A2B.tmp"
            ' with ".../x.png" becomes "tmp1A2B.png", and with ".../x.jpeg" "tmp1A2B.jpeg".
            NewFileName = Left(NewFileName, NewFileName.Length - 4)
            NewFileName = NewFileName & IO.Path.GetExtension(MediaURL)

            ' RenameFile takes only a new name and keeps the file in the temp folder.
            My.Computer.FileSystem.RenameFile(sTempFileName, NewFileName)
            ' GetFileInfo does not need the file to exist, so the old temp path still yields the
            ' temp folder's name after the rename.
            sLocalPath = My.Computer.FileSystem.GetFileInfo(sTempFileName).DirectoryName

            If Not sLocalPath.EndsWith("\") Then
                sLocalPath &= "\"
            End If

            sLocalPath &= NewFileName

        Catch ex As Exception

            msLastError.Clear()
            msLastError.Append(ex.Message)

            ___PSDebug.Append("Error downloading file : " & ex.Message, DebugMode.Normal, DebugIndent.None)

            ' Removes the temp file GetTempFileName created. Delete does nothing if it is gone.
            IO.File.Delete(sTempFileName)
            sLocalPath = ""

        End Try

        ___PSDebug.Append("Finish CTwitter.GetImage with " & sLocalPath, DebugMode.Normal, DebugIndent.Outdent)

        Return sLocalPath

    End Function

    ''' <summary>
    ''' ReAuthorise blanks both tokens and rebuilds the authoriser, so the PIN flow runs again.
    ''' Without it, Initialise must already have created mTwitterAuthoriser.
    ''' </summary>
    Public Function Authorise(Optional ByVal ReAuthorise As Boolean = False) As Boolean

        'does the user already have an access token (ie. have they already authorised?)

        ___PSDebug.Append("Start CTwitter.Authorise", DebugMode.Normal, DebugIndent.Indent)

        If ReAuthorise Then
            mstrAccessToken = ""
            mstrOAuthToken = ""
            CreateAuthoriser()
        End If

        ' When the authoriser already reports itself authorised, for example with tokens read from
        ' the registry, no browser is shown.
        If Not mTwitterAuthoriser.IsAuthorized Then

            ___PSDebug.Append("Authorising...", DebugMode.Normal, DebugIndent.None)

            Try

                ' Authorize drives the two delegates set in CreateAuthoriser: it first shows the
                ' approval page modally, then reads the PIN from the form.
                mTwitterAuthoriser.Authorize()

            Catch ex As Exception

                msLastError.Clear()
                msLastError.Append(ex.Message)

                ___PSDebug.Append("Authorisation error : " & ex.Message, DebugMode.Normal, DebugIndent.None)

                ___PSDebug.Append("Finish CTwitter.Authorise", DebugMode.Normal, DebugIndent.Outdent)
                Return False

            End Try

        End If

        ___PSDebug.Append("Authorised", DebugMode.Normal, DebugIndent.None)

        ' The tokens are copied back from the authoriser so the registry write below saves what
        ' was actually used.
        mstrAccessToken = mTwitterAuthoriser.Credentials.AccessToken
        mstrOAuthToken = mTwitterAuthoriser.Credentials.OAuthToken

        ___PSDebug.Append("Saving reg tokens", DebugMode.Normal, DebugIndent.None)

        WriteRegAccessTokens()

        ___PSDebug.Append("Finish CTwitter.Authorise", DebugMode.Normal, DebugIndent.Outdent)
        ' Returns the authoriser's own state rather than True, so the result reflects whatever the
        ' PIN exchange produced.
        Return mTwitterAuthoriser.IsAuthorized

    End Function

#End Region

#Region "CONSTRUCTOR"

    ''' <summary>
    ''' ServicePointManager is process-wide, so this setting also affects every other web request in
    ''' the application, including the WebClient in GetImage.
    ''' </summary>
    Public Sub New()

        'this sub ensures that only TLS1.2 security protocol is used

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

    End Sub

#End Region

#Region "PRIVATE METHODS"

    ''' <summary>
    ''' The order matters: tokens are read first because CreateAuthoriser copies them into the
    ''' credentials, and the browser must exist before Authorise can trigger the delegates. Any
    ''' exception, registry errors included, gives False with the message in LastError.
    ''' </summary>
    Public Function Initialise() As Boolean

        ___PSDebug.Append("Start CTwitter.Initialise", DebugMode.Normal, DebugIndent.Indent)
        msLastError.Clear()

        Try

            ReadRegAccessTokens()

            mfrmBrowser = New frmBrowser

            CreateAuthoriser()
            Initialise = Authorise()

        Catch ex As Exception

            ___PSDebug.Append("Error : " & ex.Message, DebugMode.Normal, DebugIndent.None)
            msLastError.Append(ex.Message)
            Initialise = False

        End Try

        ___PSDebug.Append("Finish CTwitter.Initialise", DebugMode.Normal, DebugIndent.Outdent)

    End Function

    ''' <summary>
    ''' Builds a new authoriser from the current field values; setting properties later does not
    ''' reach it until this runs again.
    ''' </summary>
    Private Sub CreateAuthoriser()

        ___PSDebug.Append("Start CTwitter.CreateAuthoriser", DebugMode.Normal, DebugIndent.Indent)

        'do the Twitter authentication stuff here and get it out of the way!

        mTwitterAuthoriser = New PinAuthorizer()

        mTwitterAuthoriser.UseCompression = True

        ___PSDebug.Append("Setting credentials", DebugMode.Normal, DebugIndent.None)

        Dim credentials = New InMemoryCredentials()

        credentials.ConsumerKey = mstrConsumerKey
        credentials.ConsumerSecret = mstrConsumerSecret
        credentials.OAuthToken = mstrOAuthToken
        credentials.AccessToken = mstrAccessToken

        mTwitterAuthoriser.Credentials = credentials

        'after version 5.0, Twitter changed their end points
        'See here for why this change is needed : https://linqtotwitter.codeplex.com/workitem/164

        mTwitterAuthoriser.OAuthAccessTokenUrl = "https://api.twitter.com/oauth/access_token"
        mTwitterAuthoriser.OAuthAuthorizeUrl = "https://api.twitter.com/oauth/authorize"
        mTwitterAuthoriser.OAuthRequestTokenUrl = "https://api.twitter.com/oauth/request_token"

        ' ShowDialog blocks, so Authorize waits here until the user closes the browser form.
        mTwitterAuthoriser.GoToTwitterAuthorization =
            Sub(pagelink)

                ___PSDebug.Append("Start GoToTwitterAuthorization", DebugMode.Normal, DebugIndent.Indent)

                'use whatever code or mechanism you like to go to the twitter 
                'authorization page and return when the user has authorized your app

                mfrmBrowser.NavigateTo(pagelink)
                mfrmBrowser.ShowDialog()

                ___PSDebug.Append("Finish GoToTwitterAuthorization", DebugMode.Normal, DebugIndent.Outdent)

            End Sub

        ' Yields the text the user typed in the form, or "" when the form was cancelled or never
        ' created.
        mTwitterAuthoriser.GetPin =
            Function()

                ___PSDebug.Append("Start GetPin", DebugMode.Normal, DebugIndent.Indent)

                'use whatever code or mechanism you like to present a 
                'PIN entry form to the user and return the user-entered value

                If Not mfrmBrowser Is Nothing Then
                    If mfrmBrowser.Cancelled Then
                        ___PSDebug.Append("Finish GetPin - Browser Cancelled", DebugMode.Normal, DebugIndent.Outdent)
                        Return ""
                    Else
                        ___PSDebug.Append("Finish GetPin - OK", DebugMode.Normal, DebugIndent.Outdent)
                        Return mfrmBrowser.txtPIN.Text
                    End If
                Else
                    ___PSDebug.Append("Finish GetPin - No Browser", DebugMode.Normal, DebugIndent.Outdent)
                    Return ""
                End If

            End Function

        ___PSDebug.Append("Finish CTwitter.CreateAuthoriser", DebugMode.Normal, DebugIndent.Outdent)

    End Sub

#End Region

#Region "PUBLIC ACCESSORS"

    ''' <summary>
    ''' Empty until a failure is caught; Initialise clears it at the start of each run.
    ''' </summary>
    Public ReadOnly Property LastError As String
        Get
            Return msLastError.ToString
        End Get
    End Property

    Public Property AccessToken As String
        Get
            Return mstrAccessToken
        End Get
        Set(value As String)
            mstrAccessToken = value
        End Set
    End Property

    Public Property ConsumerKey As String
        Get
            Return mstrConsumerKey
        End Get
        Set(value As String)
            mstrConsumerKey = value
        End Set
    End Property

    Public Property ConsumerSecret As String
        Get
            Return mstrConsumerSecret
        End Get
        Set(value As String)
            mstrConsumerSecret = value
        End Set
    End Property

    ''' <summary>
    ''' The setter prefixes value with a fixed HKEY_CURRENT_USER software path, so the getter
    ''' returns the full path rather than what was assigned. Setting "Bot1" makes the getter return
    ''' that path ending in "Bot1".
    ''' </summary>
    Public Property AuthRegKey As String
        Get
            Return mstrAuthRegKey
        End Get
        Set(value As String)

            mstrAuthRegKey = "HKEY_CURRENT_USER\Software\PrinoVik\Utils\Tweeter\" & value

            ___PSDebug.Append("Set AuthRegKey - " & mstrAuthRegKey, DebugMode.Normal, DebugIndent.None)

        End Set
    End Property

    Public Property SilentMode As Boolean
        Get
            Return mbSilentMode
        End Get
        Set(value As Boolean)
            mbSilentMode = value
        End Set
    End Property

#End Region

End Class
