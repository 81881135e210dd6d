' Hosts a Chromium browser in a dialog so a user can sign in through the Facebook auth URI, then
' reads the access token from the redirect URL. Load starts a three-minute countdown and creates
' the hidden browser. The continue button stops the countdown and navigates, or shows an offline
' message and restarts the countdown when there is no network. When a "login_success" URL arrives,
' the token and its expiry are stored in OAuthCode and TokenExpires, and the form hides itself.
' Callers read Cancelled, OAuthCode and TokenExpires after the window hides or closes.
Imports CefSharp.WinForms
Imports CefSharp
Imports System.Timers
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports System.Reflection


Public Class frmFacebookBrowser

    Private Const C_TIMEOUT As Integer = 120000

    Public Event NavigationComplete()

    Public Property FacebookAuthUri As Uri

    ''' <summary>
    ''' Results for the caller. OAuthCode holds the access_token value, and TokenExpires holds the
    ''' expires_in value as an integer.
    ''' </summary>
    Protected Friend Cancelled As Boolean = False
    Protected Friend OAuthCode As String = ""
    Protected Friend TokenExpires As Integer = 0

    Private WithEvents _browser As ChromiumWebBrowser

    ''' <summary>
    ''' Tag holds the remaining milliseconds of the countdown, and each one-second tick takes 1000
    ''' from it.
    ''' </summary>
    Private _closeTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Displays the web browser add-in
    ''' </summary>
    Private Sub NavigateToFacebookLogin()
        ___PSDebug.EnterMethod()
        If My.Computer.Network.IsAvailable Then
            lblInfo.Visible = False
            _browser.Visible = True
            lblAuthRequired.Visible = False
            cmdContinueFB.Visible = False
            lblClose.Visible = False
            Try
                ' Nothing is created here when Load has already built the browser, so the existing
                ' control is reused.
                InitialiseBrowser()
                _browser.Load(FacebookAuthUri.ToString)
            Catch ex As Exception
                ___PSDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            End Try
        Else
            lblInfo.Visible = True
            _browser.Visible = False
            lblAuthRequired.Visible = False
            cmdContinueFB.Visible = False
            lblClose.Visible = True
            ' The continue button stopped the countdown, so it starts again to close the window.
            _closeTimer.Start()
            Exit Sub
        End If
        ___PSDebug.ExitMethod()

    End Sub

    Public Delegate Sub NavigateToDelegate(ByVal Uri As String)
    Public Delegate Sub ShowFormDelegate()

    Public Sub ShowForm()
        If Not Me.InvokeRequired Then
            ' Before Load the browser control does not exist yet, so the form is shown as a dialog.
            If Me._browser IsNot Nothing AndAlso Me._browser.InvokeRequired Then
                Me._browser.Show()
            Else
                Me.ShowDialog()
            End If
        End If
    End Sub

    Private Sub _browser_FrameLoadStart(sender As Object, e As CefSharp.FrameLoadStartEventArgs) Handles _browser.FrameLoadStart
        ' For "…/login_success.html#access_token=AB&expires_in=60", splitting on "#" gives a
        ' fragment that splits on "&" into "access_token=AB" and "expires_in=60". That yields
        ' OAuthCode "AB" and TokenExpires 60. Each value is taken after the first "=", so any
        ' later "=" stays in the value.
        If e.Url.ToString.Contains("login_success") Then
            Dim splitter() As String = Split(e.Url.ToString, "#")
            For Each section As String In splitter
                If section.ToLower.Contains("access_token=") Then
                    Dim keys() As String = Split(section, "&")
                    For Each key As String In keys
                        If key.StartsWith("access_token") Then
                            OAuthCode = key.Substring(key.IndexOf("=") + 1)
                            Cancelled = False
                            ' This event can be raised off the UI thread, so Hide is marshalled
                            ' through Invoke.
                            If Me.InvokeRequired Then
                                Me.Invoke(Sub()
                                              Me.Hide()
                                          End Sub)
                            Else
                                Me.Hide()
                            End If
                        ElseIf key.StartsWith("expires_in") Then
                            TokenExpires = CInt(key.Substring(key.IndexOf("=") + 1))
                        End If
                    Next
                End If
            Next

        End If

        ' This is raised on every frame load start, whether or not the URL held a token.
        RaiseEvent NavigationComplete()

    End Sub

    Private Sub frmFacebookBrowser_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close of the shown window marks the sign-in cancelled. Other close reasons,
        ' and the modal loop ending after the token's Hide (which Mono reports as UserClosing),
        ' keep the current value.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            Me.Cancelled = True
        End If
        ' This detaches the countdown so it stops running after closing. Load attaches it again if
        ' the form loads again.
        RemoveHandler _closeTimer.Tick, AddressOf CloseTimerTick

    End Sub

    Private Sub frmFacebookBrowser_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' The halves are rounded to integers on assignment, so a 500 wide form and a 101 wide
        ' label give 199.5, placed at 200.
        lblInfo.Left = (Me.Width - Me.lblInfo.Width) / 2
        lblInfo.Top = (Me.Height - Me.lblInfo.Height) / 2
        cmdContinueFB.Left = (Me.Width - Me.cmdContinueFB.Width) / 2
        lblClose.Left = (Me.Width - Me.lblClose.Width) / 2
    End Sub


    ''' <summary>
    ''' Destroys the web browser add-in
    ''' </summary>
    Public Sub DestroyForm()
        MyBase.Dispose()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Cancelled = True
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Cancelled = False
        Me.Hide()
    End Sub


    Private Sub cmdContinueFB_Click(sender As Object, e As EventArgs) Handles cmdContinueFB.Click
        ' The countdown stops before navigating. NavigateToFacebookLogin restarts it only when the
        ' network is unavailable.
        _closeTimer.Stop()
        NavigateToFacebookLogin()
    End Sub

    Private Sub frmFacebookBrowser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 180000 ms at 1000 ms per tick gives 180 ticks, a three-minute window.
        _closeTimer.Tag = 180000
        _closeTimer.Interval = 1000
        AddHandler _closeTimer.Tick, AddressOf CloseTimerTick
        _closeTimer.Start()
        InitialiseBrowser()

    End Sub

    Private Sub CloseTimerTick(sender As Object, e As EventArgs)
        ' For example, 180000 becomes 179000 on the first tick and shows "02:59". When the value
        ' reaches 0, the sign-in is marked cancelled and the form closes.
        _closeTimer.Tag = Val(_closeTimer.Tag) - 1000
        If _closeTimer.Tag <= 0 Then
            Cancelled = True
            Me.Close()
        Else
            lblClose.Text = "This window will close in " & TimeSpan.FromMilliseconds(CType(_closeTimer.Tag, Double)).ToString("mm\:ss")
        End If
    End Sub

    Public Sub InitialiseBrowser()

        If _browser Is Nothing Then
            ' The browser starts on about:blank and stays hidden until a navigation. It fills the
            ' client area, and its anchors keep it sized with the form.
            _browser = New ChromiumWebBrowser("about:blank") With {.ActivateBrowserOnCreation = True}
            _browser.Size = Me.ClientSize
            _browser.Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right
            Me.Controls.Add(Me._browser)
            _browser.Hide()
        End If


    End Sub


End Class
