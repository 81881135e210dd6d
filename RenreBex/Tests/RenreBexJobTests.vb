' The program's jobs, each run as its users run it: RenreBex.exe, or RenreBexDriver.exe (modMain.Main
' with a simulated user) under Mono against the stand-in server.
<Collection("server")>
Public Class RenreBexJobTests

    Private Const C_DRIVER As String = "RenreBexDriver.exe"
    Private ReadOnly _Server As ServerFixture

    Public Sub New(server As ServerFixture)
        _Server = server
    End Sub

    ''' <summary>
    ''' Keeps only post lines, such as "FACEBOOK feed to wall: ...", which contain " to "; login and
    ''' token lines are left out.
    ''' </summary>
    Private Function Posts(start As Integer) As List(Of String)
        Return _Server.Printed(start).Where(Function(line) line.Contains(" to ")).ToList
    End Function

    ''' <summary>
    ''' Each case must stop at a start-up check before any request reaches the server.
    ''' </summary>
    <Theory>
    <InlineData("/APPAUTHREF=a", "App Closing: Either a message or a valid image path must be specified.")>
    <InlineData("/IMAGE=BIG /APPAUTHREF=a", "App Closing: An image posted to Facebook must be less than 10Mb in size.")>
    <InlineData("/message=Hi /POSTIMMEDIATELY", "App Closing: AppAuthKey not specified.")>
    Public Sub StartUpChecksEndTheRunInTheDebugLog(args As String, closing As String)
        Dim big As String = Path.Combine(_Server.Folder, "big.png")
        ' The file is exactly 10*1024*1024 bytes, since the array's upper bound is one less than
        ' its length. The size check rejects it, so exactly 10 MB is not allowed.
        File.WriteAllBytes(big, New Byte(10 * 1024 * 1024 - 1) {})
        Dim start As Integer = _Server.Count

        ' BIG is replaced by the file's path. A new home gives the run an empty user registry.
        _Server.Run("RenreBex.exe", "/debug " & args.Replace("BIG", big), _Server.NewHome)

        ' Reads only this run's part of today's log, from its last "App Started".
        Dim log As String = _Server.LastLog("RenreBex")
        Assert.Contains(closing, log)
        Assert.Empty(_Server.Printed(start))
    End Sub

    <Fact>
    Public Sub ClosingTheSignInWindowPostsNothing()
        Dim start As Integer = _Server.Count

        ' Closes the sign-in window instead of continuing.
        Dim output = _Server.Run(C_DRIVER, "/MESSAGE=Hi /APPAUTHREF=a /POSTIMMEDIATELY /DEBUG", _Server.NewHome, "frmFacebookBrowser:close")

        Dim log As String = _Server.LastLog("RenreBexDriver")
        Assert.Contains("Authorisation failure : The login process was cancelled by the user.", log)
        ' ReadRegistryTokens must be entered on the log line right after Initialise, one
        ' indentation level deeper.
        Assert.Matches("\n[^\n]* 0001 Enter FacebookPoster.Initialise [^\n]*\n[^\n]* 0001     Enter FacebookPoster.ReadRegistryTokens", log)
        Assert.Empty(_Server.Printed(start))
        ' The status is still "Initialising..." because the run ended at sign-in. The LOG line
        ' shows that DebugPath came from the machine values file the fixture wrote.
        Assert.Contains("STATUS Initialising...", output)
        Assert.Contains("LOG " & Path.Combine(_Server.Folder, "logs") & "\" & vbLf, output)
    End Sub

    <Fact>
    Public Sub SignInThenPostImmediatelyToTheWall()
        Dim start As Integer = _Server.Count

        Dim output = _Server.Run(C_DRIVER, "/WALL ""/MESSAGE=Event Title : \n\n- Opening Night - "" /APPAUTHREF=a /POSTIMMEDIATELY /SILENT", _Server.NewHome, "frmFacebookBrowser:continue")

        Dim lines = _Server.Printed(start)
        ' The order is login, token exchange, page list, and then the post.
        Assert.StartsWith("FACEBOOK login", lines(0))
        Assert.StartsWith("FACEBOOK long-lived token", lines(1))
        Assert.Equal("FACEBOOK accounts: 2 page(s)", lines(2))
        Assert.Equal("FACEBOOK feed to wall: message=""Event Title : \n\n- Opening Night - """, lines(3))
        Assert.Contains("STATUS Complete (OK).", output)
    End Sub

    <Fact>
    Public Sub PostImmediatelyToAPageWithItsToken()
        Dim start As Integer = _Server.Count

        Dim output = _Server.Run(C_DRIVER, "/PAGE=1002 /MESSAGE=Tonight /APPAUTHREF=a /POSTIMMEDIATELY", _Server.NewHome, "frmFacebookBrowser:continue")

        Assert.Equal({"FACEBOOK feed to 1002: message=""Tonight"""}, Posts(start))
        Assert.Contains("STATUS Complete (OK).", output)
    End Sub

    <Fact>
    Public Sub EditWindowChecksThenPostsToTheChosenPage()
        Dim start As Integer = _Server.Count

        ' After sign-in, show reports the window's state. A blank text post is refused with a
        ' message, then a post with the page selection cleared is refused, and then page 1002 is
        ' posted to.
        Dim output = _Server.Run(C_DRIVER, "/PAGE=1001 /MESSAGE=Tonight /APPAUTHREF=a", _Server.NewHome,
                                 "frmFacebookBrowser:continue|frmEdit:show|frmEdit:text= |frmEdit:post|msg:close|frmEdit:text=Live at 8|frmEdit:page=|frmEdit:post|msg:close|frmEdit:page=1002|frmEdit:post")

        ' page=1001 comes from /PAGE and pages=2 from the server's page list. titleInk needs at
        ' least one title pixel.
        Assert.Matches("EDIT text=Tonight image=False wall=False page=1001 pages=2 pageEnabled=True titleInk=[1-9]", output)
        Assert.Contains("MSG Please enter some text to post.", output)
        Assert.Contains("MSG Please select a page to post to.", output)
        ' The two refused attempts sent nothing.
        Assert.Equal({"FACEBOOK feed to 1002: message=""Live at 8"""}, Posts(start))
        Assert.Contains("STATUS Complete (OK).", output)
    End Sub

    <Fact>
    Public Sub EditWindowPreselectsTheLastPageAndReportsAFailedPost()
        Dim home As String = _Server.NewHome
        ' A first run in the same home posts to 1002, so 1002 is stored as the last page.
        _Server.Run(C_DRIVER, "/PAGE=1002 /MESSAGE=First /APPAUTHREF=a /POSTIMMEDIATELY /SILENT", home, "frmFacebookBrowser:continue")
        Dim picture As String = _Server.Picture(".dat", 20, 20, Drawing.Imaging.ImageFormat.Png)
        Dim start As Integer = _Server.Count

        ' Page 777 is not in the list, so the stored last page 1002 is preselected. The post then
        ' fails before any request reaches the server.
        Dim output = _Server.Run(C_DRIVER, $"/PAGE=777 /MESSAGE=Second /IMAGE={picture} /APPAUTHREF=a", home, "frmFacebookBrowser:continue|frmEdit:show|frmEdit:post|msg:close")

        Assert.Contains("EDIT text=Second image=True wall=False page=1002 pages=2 pageEnabled=True", output)
        Assert.Contains("MSG Error posting to Facebook:", output)
        Assert.Contains("STATUS Complete (Failed).", output)
        Assert.Empty(Posts(start))
    End Sub

    <Fact>
    Public Sub ImageWithTheTextClearedIsPostedAsAPhoto()
        Dim picture As String = _Server.Picture(".png", 40, 30, Drawing.Imaging.ImageFormat.Png)
        Dim start As Integer = _Server.Count

        ' Clearing the text leaves the image, which is sent as a photo with an empty caption at
        ' its own 40x30 size.
        Dim output = _Server.Run(C_DRIVER, $"/PAGE=1001 /MESSAGE=Tonight /IMAGE={picture} /APPAUTHREF=a", _Server.NewHome, "frmFacebookBrowser:continue|frmEdit:text=|frmEdit:post")

        Assert.Matches("^FACEBOOK photo to 1001: caption="""" .* size=40x30 type=image/png$", Posts(start).Single)
        Assert.Contains("STATUS Complete (OK).", output)
    End Sub

    <Fact>
    Public Sub ClosingTheEditWindowPostsNothing()
        Dim start As Integer = _Server.Count

        ' Closes the edit window instead of posting.
        _Server.Run(C_DRIVER, "/MESSAGE=Tonight /APPAUTHREF=a", _Server.NewHome, "frmFacebookBrowser:continue|frmEdit:close")

        Assert.Empty(Posts(start))
    End Sub

    <Fact>
    Public Sub BitmapIsScaledAndSentAsJpegThenDeleted()
        ' A 2000x1000 bitmap is expected at 960x480 as JPEG, and /DELETEIMAGE must remove the
        ' source file afterwards.
        Dim picture As String = _Server.Picture(".bmp", 2000, 1000, Drawing.Imaging.ImageFormat.Bmp)
        Dim start As Integer = _Server.Count

        _Server.Run(C_DRIVER, $"/WALL /MESSAGE=Caption /IMAGE={picture} /DELETEIMAGE /APPAUTHREF=a /POSTIMMEDIATELY /SILENT", _Server.NewHome, "frmFacebookBrowser:continue")

        Assert.Matches("^FACEBOOK photo to wall: caption=""Caption"" file=.* size=960x480 type=image/jpeg$", Posts(start).Single)
        Assert.False(File.Exists(picture))
    End Sub

    <Fact>
    Public Sub StoredTokensPostWithoutSignInUntilTheyExpire()
        Dim home As String = _Server.NewHome
        ' The first run signs in and stores tokens in this home's registry.
        _Server.Run(C_DRIVER, "/WALL /MESSAGE=One /APPAUTHREF=a /POSTIMMEDIATELY /SILENT", home, "frmFacebookBrowser:continue")
        Dim start As Integer = _Server.Count

        ' This run has no steps, so it has to post with the stored tokens without showing the
        ' sign-in window.
        _Server.Run(C_DRIVER, "/PAGE=1001 /MESSAGE=Two /APPAUTHREF=a /POSTIMMEDIATELY /SILENT", home)
        ' Mono keeps this home's user registry as XML files under .mono/registry, with lower-case
        ' key folders.
        Dim values As String = Path.Combine(home, ".mono/registry/CurrentUser/software/prinovik/utils/facebook/a/values.xml")
        ' Moves the stored user token expiry into the past, so the third run must sign in again.
        File.WriteAllText(values, Text.RegularExpressions.Regex.Replace(File.ReadAllText(values), "(""UserAccessTokenExpires""\s+type=""string"">)[^<]*", "${1}01/01/2020 00:00:00"))
        _Server.Run(C_DRIVER, "/WALL /MESSAGE=Three /APPAUTHREF=a /POSTIMMEDIATELY /SILENT", home, "frmFacebookBrowser:continue")

        Dim lines = _Server.Printed(start)
        Assert.Equal("FACEBOOK feed to 1001: message=""Two""", lines(0))
        Assert.StartsWith("FACEBOOK login", lines(1))
        Assert.Equal("FACEBOOK feed to wall: message=""Three""", lines.Last)
    End Sub

    <Fact>
    Public Sub RightClickOnTheTextOpensTheEditMenu()
        ' The first right-click has no selection, so cut and copy are off. After three characters
        ' are selected, they are on.
        Dim output = _Server.Run(C_DRIVER, "/MESSAGE=Tonight /APPAUTHREF=a", _Server.NewHome,
                                 "frmFacebookBrowser:continue|frmEdit:rightclick|frmEdit:select=3|frmEdit:rightclick|frmEdit:close")

        Assert.Contains("MENU visible=True atClick=True cut=False copy=False paste=False", output)
        Assert.Contains("MENU visible=True atClick=True cut=True copy=True", output)
    End Sub

    <Fact>
    Public Sub TypedNewLinesBecomeNewLines()
        ' A typed backslash-n pair becomes a line feed.
        Assert.Equal("Title :" & vbLf & vbLf & "- Night", ModGeneral.RestoreTypographics2("Title :\n\n- Night"))
    End Sub

End Class
