Imports System.Threading
Imports RenreBex.FacebookPoster

''' <summary>
''' Entry point. The steps run in this order: read the switches, check the inputs, authorise if
''' needed, optionally let the user edit the post, post it, optionally delete the image, then exit.
''' </summary>
Module modMain

    Private Const C_LIVE_CONSUMER_KEY As String = "<FACEBOOK_APP_ID>"
    Private Const C_LIVE_CONSUMER_SECRET As String = "<FACEBOOK_APP_SECRET>"

    Private Const C_TEST_CONSUMER_KEY As String = "<FACEBOOK_TEST_APP_ID>"
    Private Const C_TEST_CONSUMER_SECRET As String = "<FACEBOOK_TEST_APP_SECRET>"

    Private mstrImagePath As String = ""
    Private mstrMessage As String = ""
    Private mbDisplayProgress As Boolean = False
    Private mbSilent As Boolean = False
    Private mbPostImmediately As Boolean = False
    Private mstrAppAuthKey As String = ""
    Private mbDeleteImage As Boolean
    Private mclsFacebook As FacebookPoster
    Private mfrmFacebook As frmFacebook
    Private mbPostToWall As Boolean = True
    ''' <summary>
    ''' Zero means no page was given. It is also the value the wall branch passes to
    ''' PostFacebookUpdate by default.
    ''' </summary>
    Private mPostToPageID As Decimal = 0

    Public Sub Main()

        Dim lstrCommandLine As String
        Dim lbDebug As Boolean
        Dim lstrAllArgs As String = ""

        'e.g.
        '     /IMAGE="C:\Images\PhotoUpload\20131209_1123_TEST_FUNCTIONALITY.png"
        '     /MESSAGE="Event Title : \n\n- Opening Night - "

        'Set up unhandled exception event handler
        '
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException

        ' Switches are matched case-insensitively, and unknown ones are ignored. A switch given
        ' twice keeps its last value, and whichever of /WALL or /PAGE= comes last decides
        ' mbPostToWall.
        For Each lstrCommandLine In My.Application.CommandLineArgs

            ' Collected only for the start-up log line.
            lstrAllArgs &= lstrCommandLine & " "

            If lstrCommandLine.ToUpper.StartsWith("/IMAGE=") Then

                ' Everything after the first "=" is the value, so a value may contain further "="
                ' signs. All double quotes are then stripped, including any inside the value.
                mstrImagePath = lstrCommandLine.Substring(lstrCommandLine.IndexOf("=") + 1)
                mstrImagePath = mstrImagePath.Replace("""", "")

            ElseIf lstrCommandLine.ToUpper = "/DELETEIMAGE" Then

                mbDeleteImage = True

            ElseIf lstrCommandLine.ToUpper = "/WALL" Then

                mbPostToWall = True
                mPostToPageID = 0

            ElseIf lstrCommandLine.ToUpper.StartsWith("/PAGE=") Then

                mbPostToWall = False
                ' TryParse sets the ID to 0 when it fails, so an unparsable page ID still selects
                ' page mode, with ID 0.
                Decimal.TryParse(lstrCommandLine.Substring(lstrCommandLine.IndexOf("=") + 1), mPostToPageID)

            ElseIf lstrCommandLine.ToUpper.StartsWith("/MESSAGE=") Then

                mstrMessage = ModGeneral.RestoreTypographics2(lstrCommandLine.Substring(lstrCommandLine.IndexOf("=") + 1))
                mstrMessage = mstrMessage.Replace("""", "")

            ElseIf lstrCommandLine.ToUpper = "/POSTIMMEDIATELY" Then

                mbPostImmediately = True

            ElseIf lstrCommandLine.ToUpper = "/SILENT" Then

                mbSilent = True

            ElseIf lstrCommandLine.ToUpper = "/DEBUG" Then

                lbDebug = True

            ElseIf lstrCommandLine.ToUpper.StartsWith("/APPAUTHREF=") Then

                mstrAppAuthKey = lstrCommandLine.Substring(lstrCommandLine.IndexOf("=") + 1)
                mstrAppAuthKey = mstrAppAuthKey.Replace("""", "")

            End If

        Next lstrCommandLine

        ' Must run before any Append call, because it decides whether logging is on and sets the
        ' file path. The empty custom part gives a log named AppName.yyyyMMdd.log.
        ___PSDebug.InitDebug("", lbDebug)

        ___PSDebug.Append(StrDup(50, "-"))
        ___PSDebug.Append("App Started : " & lstrAllArgs)

        'The MUST exist and be < 10Mb or the message must be at least specified.
        '
        If (String.IsNullOrEmpty(mstrMessage)) AndAlso
           (Not My.Computer.FileSystem.FileExists(mstrImagePath)) Then

            ' There is neither a message nor an existing image file, so there is nothing to post.
            ___PSDebug.Append("App Closing: Either a message or a valid image path must be specified.")

            ' Application.Exit does not return from Main, so Exit Sub is still needed to stop
            ' here.
            Application.Exit()
            Exit Sub

        ElseIf Not My.Computer.FileSystem.FileExists(mstrImagePath) Then

            ' A message without an existing image carries on as a text-only run. Only the log
            ' records the missing file.
            ___PSDebug.Append("Image not found (" & mstrImagePath & ")")

        ElseIf My.Computer.FileSystem.GetFileInfo(mstrImagePath).Length >= 10 * 1024 * 1024 Then

            ' The limit is 10 * 1024 * 1024 = 10,485,760 bytes, and a file of exactly that size is
            ' rejected.
            ___PSDebug.Append("App Closing: An image posted to Facebook must be less than 10Mb in size.")

            Application.Exit()
            Exit Sub

        End If

        If String.IsNullOrEmpty(mstrAppAuthKey) Then

            ___PSDebug.Append("App Closing: AppAuthKey not specified.")
            Application.Exit()
            Exit Sub

        End If

        ' Both calls must come before the first form is created on the next lines.
        ' SetCompatibleTextRenderingDefault throws once a window exists.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(True)

        mfrmFacebook = New frmFacebook

        If Not mbSilent Then

            mfrmFacebook.lblInfo.Text = "Initialising..."
            mfrmFacebook.lblInfo.Refresh()

        End If

        mclsFacebook = New FacebookPoster
        With mclsFacebook

            .ConsumerKey = C_LIVE_CONSUMER_KEY
            .ConsumerSecret = C_LIVE_CONSUMER_SECRET

            'The facebook plugin hasn't been validated by FB so we only get 10 logons per
            'hour for every IP address. For testing, use eMail accounts where this is not
            'an issue.
            .AuthRegKey = mstrAppAuthKey

            .Initialise("manage_pages,publish_pages")

            Dim lbNeedsAuth As Boolean = False

            ' Wall posts only need the user token to be unexpired. Page posts also need a valid
            ' token for that specific page.
            If mbPostToWall Then

                'Are we up to date with posting to the FB Wall ?

                If .AuthTokenExpiryDateUtc.ToLocalTime < Now Then

                    lbNeedsAuth = True

                End If

            Else

                'Are we up to date with posting to FB pages as they both have to be current ?

                lbNeedsAuth = Not .HasValidPageToken(mPostToPageID)

            End If

            If lbNeedsAuth Then

                'If not, then require authorisation
                '

                Try

                    ' On failure nothing is posted and the image is never deleted.
                    .Authenticate()

                Catch ex As Exception

                    ___PSDebug.Append(String.Format("Authorisation failure : {0}", ex.Message))

                    If mclsFacebook IsNot Nothing Then

                        mclsFacebook.Close()

                    End If

                    Application.Exit()
                    Exit Sub

                End Try

                '================================================================
                'Get the accounts associated with our user ID
                '================================================================

                .AcquirePages()

            End If

        End With

        If Not mbSilent Then

            'Auth or no auth, the app will show a control bar
            'whilst it's working in CEF and that will then
            'close the application when the progress reaches
            '100%

            mfrmFacebook.Show()
            ' Main itself runs no message loop outside ShowDialog, so this form and its label are
            ' repainted through explicit Refresh calls.
            mfrmFacebook.Refresh()

        End If

        ' In wall mode mPostToPageID is 0, as /WALL clears it: the same value the wall call below
        ' sends by default.
        If mbPostImmediately Then

            'Just post straight immediately with no further
            'info gathering at the user's end.
            '
            PostFacebookUpdate(mPostToPageID)

        Else

            'If we're not posting immediately, we assume
            'the we prompt the user and/or for the API
            'key data etc.

            'Facebook auth has gone OK so we can allow the user to add an
            'image and make a comment about it. We need a prompt scratch
            'form which also doubles as an image viewer.

            If Not mbSilent Then

                ' Only interactive runs reach the edit form. /SILENT without /POSTIMMEDIATELY
                ' posts nothing and goes straight on to clean-up.
                Dim lfrmEdit = New frmEdit

                lfrmEdit.SetText(mstrMessage)

                If My.Computer.FileSystem.FileExists(mstrImagePath) Then

                    ' FromFile keeps the file open until the image is disposed, hence the
                    ' thumbnail copy below.
                    Dim limgImage = Drawing.Image.FromFile(mstrImagePath)
                    Dim lnRatio As Double

                    ' Scales the longer side to the matching side of the picture box; a square
                    ' image uses the height. For example, a 4000 x 3000 image in a 400 pixel wide
                    ' box gives a ratio of 0.1 and a 400 x 300 thumbnail. An image smaller than
                    ' the box gets a ratio above 1 and is enlarged.
                    If limgImage.Width > limgImage.Height Then

                        lnRatio = lfrmEdit.picImage.Width / limgImage.Width

                    Else

                        lnRatio = lfrmEdit.picImage.Height / limgImage.Height

                    End If

                    Dim limgFullImage = limgImage

                    limgImage = limgImage.GetThumbnailImage(CInt(limgImage.Width * lnRatio),
                                                            CInt(limgImage.Height * lnRatio),
                                                            AddressOf ThumbAbort,
                                                            IntPtr.Zero)

                    'Release the file so that it can be deleted later
                    limgFullImage.Dispose()

                    lfrmEdit.picImage.Image = limgImage
                    lfrmEdit.HasImage = True

                End If

                ___PSDebug.Append("Opening edit post window")

                lfrmEdit.cboPages.Items.Clear()

                'Populate the pages associated with the user but NOT the user themselves

                Dim lacboItems(0 To mclsFacebook.UserPages.Count - 1) As ComboBoxItem

                ' With no pages the array above is declared 0 To -1, which is empty, so this loop
                ' does nothing and the list stays empty.
                For lnIndex As Integer = 0 To mclsFacebook.UserPages.Count - 1
                    With mclsFacebook.UserPages.Item(lnIndex)
                        lacboItems(lnIndex) = New ComboBoxItem(.PageName, .PageId)
                    End With
                Next lnIndex

                lfrmEdit.cboPages.DisplayMember = "Name"
                lfrmEdit.cboPages.ValueMember = "Value"
                lfrmEdit.cboPages.DataSource = lacboItems

                ' The Integer count converts to Boolean: 0 disables the page option, and any other
                ' count enables it.
                lfrmEdit.optPage.Enabled = lfrmEdit.cboPages.Items.Count

                If mbPostToWall Then

                    'User wants post to the wall

                    lfrmEdit.optWall.Checked = True
                    lfrmEdit.cboPages.Enabled = False

                Else

                    'User wants post to page, is the page in
                    'the available pages ?

                    Dim lbFound As Boolean = False

                    For Each lcboItem In lacboItems

                        If lcboItem.Value = mPostToPageID Then

                            ' This works because ValueMember points at "Value" above.
                            lfrmEdit.cboPages.SelectedValue = mPostToPageID

                            lbFound = True
                            Exit For

                        End If

                    Next lcboItem

                    If Not lbFound Then

                        'If the page wasn't in the list of available pages we set
                        'the default to wall and/or the last page checked by the user.
                        '
                        If (CDbl(mclsFacebook.LastPageID) <> 0) AndAlso (lfrmEdit.optPage.Enabled) Then

                            'Just opt the user in to post to the LastPageID
                            'as that's what's most likely to be the overall
                            'selection when the post is being done for real
                            '
                            lfrmEdit.optPage.Checked = True
                            lfrmEdit.cboPages.SelectedValue = CDec(mclsFacebook.LastPageID)
                            lfrmEdit.cboPages.Enabled = True

                        Else

                            'Always default to wall if the page can't be
                            'located
                            '
                            lfrmEdit.optWall.Checked = True
                            lfrmEdit.cboPages.Enabled = False

                        End If

                    Else

                        'Default the selection to the  page identified by the
                        'caller 
                        '
                        lfrmEdit.optWall.Checked = False
                        lfrmEdit.optPage.Checked = True
                        lfrmEdit.cboPages.Enabled = True

                    End If

                End If

                ' Cancelling exits before the delete step, so the image is kept even with
                ' /DELETEIMAGE.
                If lfrmEdit.ShowDialog() <> DialogResult.OK Then

                    ' Append ignores an outdent at level 0.
                    ___PSDebug.Append("Application closing - edit window cancelled", DebugMode.Normal, DebugIndent.Outdent)

                    If mclsFacebook IsNot Nothing Then

                        mclsFacebook.Close()

                    End If

                    Application.Exit()
                    Exit Sub

                End If

                mstrMessage = lfrmEdit.rtfText.Text
                lfrmEdit.Close()

                If Not mbSilent Then
                    mfrmFacebook.BringToFront()

                    'Post onto selected page, or the wall
                    '
                End If

                Dim lnPage As Decimal

                If lfrmEdit.optWall.Checked Then

                    Call PostFacebookUpdate()

                Else

                    With lfrmEdit.cboPages

                        lnPage = CDec(.SelectedValue)
                        ' The page ID is passed ByRef, so lnPage holds whatever PostFacebookUpdate
                        ' leaves in it, and that value is then reselected in the list.
                        Call PostFacebookUpdate(lnPage)
                        .SelectedValue = lnPage

                    End With

                End If

            End If

        End If

        If mbDisplayProgress And Not mbSilent Then

            'Just to give the app a chance to remove the warning and
            'the form that says "Posting update..." etc.

            Thread.Sleep(2000)

        End If

        ' Reached after both successful and failed posts. A delete error is logged and the run
        ' still ends normally.
        If mbDeleteImage Then

            If My.Computer.FileSystem.FileExists(mstrImagePath) Then

                Try

                    My.Computer.FileSystem.DeleteFile(mstrImagePath)

                Catch ex As Exception

                    ___PSDebug.Append("Error deleting image file : " & ex.Message)

                End Try

            End If

        End If

        ___PSDebug.Append("Application closing.", DebugMode.Normal, DebugIndent.Outdent)

        If mclsFacebook IsNot Nothing Then

            mclsFacebook.Close()

        End If

        Application.Exit()

    End Sub

    ''' <summary>
    ''' Exists only to satisfy the callback parameter of GetThumbnailImage.
    ''' </summary>
    Private Function ThumbAbort() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Posts the message and image path, then reports the outcome on the status label and in the
    ''' log, and in a message box for interactive runs only. The wall call passes no argument, so
    ''' PageID is 0.
    ''' </summary>
    Private Sub PostFacebookUpdate(Optional ByRef PageID As Decimal = 0)
        'Posts to the Facebook page that we are logged into.  If
        'Facebook has changed we will know because the returned
        'JSON will report an ERROR and the POST section will have
        'a message in it.  NOTE that JSON is NOT automatically
        'converted into a collection or structure that one can get
        'data from by referencing a class because the source is not
        'ALWAYS the same.  To decode it we have to read through the
        'JSON looking for what we're after.
        '
        Const C_PROC = "PostFacebookUpdate"

        ' The indent here and the outdent at the end nest the lines in between one level deeper in
        ' the log.
        ___PSDebug.Append("Start " & C_PROC, DebugMode.Normal, DebugIndent.Indent)

        ' Runs in silent mode too; the form exists but is never shown.
        mfrmFacebook.lblInfo.Text = "Posting update..."
        mfrmFacebook.lblInfo.Refresh()

        If Not mclsFacebook.Post(mstrMessage, mstrImagePath, PageID) Then

            'Error posting

            mfrmFacebook.lblInfo.Text = "Complete (Failed)."
            mfrmFacebook.lblInfo.Refresh()

            ' Silent and immediate runs are unattended, so they get no blocking dialog and the
            ' error goes only to the log.
            If (Not mbSilent) AndAlso (Not mbPostImmediately) Then

                MessageBox.Show("Error posting to Facebook:" & vbLf & vbLf & mclsFacebook.LastError,
                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            End If

            ___PSDebug.Append("Error : " & mclsFacebook.LastError)

        Else

            mfrmFacebook.lblInfo.Text = "Complete (OK)."
            mfrmFacebook.lblInfo.Refresh()

            ___PSDebug.Append("Succeeded")

        End If

        ___PSDebug.Append("Finish " & C_PROC, DebugMode.Normal, DebugIndent.Outdent)

    End Sub

    ''' <summary>
    ''' Logs the exception and closes the poster. A thrown object that is not an Exception is not
    ''' logged. This handler cannot stop the process from ending.
    ''' </summary>
    Private Sub UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)

        Dim lexException As Exception

        lexException = TryCast(e.ExceptionObject, Exception)

        If lexException IsNot Nothing Then

            ___PSDebug.Append("UNHANDLED EXCEPTION: " & lexException.Message & Environment.NewLine & lexException.StackTrace)

            If mclsFacebook IsNot Nothing Then

                mclsFacebook.Close()

            End If

        End If

    End Sub

End Module
