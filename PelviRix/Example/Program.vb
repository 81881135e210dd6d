''' <summary>
''' Example use of CTwitter: PelviRixExample.exe "text to post" screen_name since_id
''' </summary>
Module Program

    ''' <summary>
    ''' Expects three arguments in order: the text to post, a screen name, and the tweet ID after
    ''' which tweets are listed. Each later step reports its own failure through LastError and the
    ''' run carries on; only a failed Initialise ends it.
    ''' </summary>
    Sub Main(ByVal args As String())

        Dim twitter As New CTwitter With {
            .ConsumerKey = "<TWITTER_CONSUMER_KEY>",
            .ConsumerSecret = "<TWITTER_CONSUMER_SECRET>",
            .AuthRegKey = "Example"}

        If Not twitter.Initialise() Then
            Console.WriteLine("Initialise failed: " & twitter.LastError)
            Exit Sub
        End If
        Console.WriteLine("Signed in")

        If twitter.PostTweet(args(0)) Then
            Console.WriteLine("Posted: " & args(0))
        Else
            Console.WriteLine("PostTweet failed: " & twitter.LastError)
        End If

        Dim latest = twitter.GetLatestTweet(args(1))
        ' Both Nothing and a Status other than OK count as failure, so the tweet's fields are read
        ' only when both checks pass.
        If latest IsNot Nothing AndAlso latest.Status = CTwitter.enTweetStatus.OK Then
            Console.WriteLine($"Latest: {latest.DateCreated:u} {latest.User}: {latest.Text}")
        Else
            Console.WriteLine("GetLatestTweet failed: " & twitter.LastError)
        End If

        Console.WriteLine($"Since {args(2)}:")
        ' Each listed tweet also prints LocalImagePath, the downloaded copy of the tweet's photo.
        For Each tweet In twitter.GetTweetsSinceID(args(1), args(2))
            Console.WriteLine($"  {tweet.ID} {tweet.DateCreated:u} {tweet.User}: {tweet.Text} {tweet.LocalImagePath}")
        Next

    End Sub

End Module
