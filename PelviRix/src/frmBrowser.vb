Imports CefSharp.WinForms

''' <summary>
''' Shows Twitter's authorisation page, which gives the user a PIN, and takes that PIN in txtPIN.
''' ShowDialog returns when the user confirms the PIN (Cancelled is False) or cancels or closes the
''' window (Cancelled is True).
''' </summary>
Public Class frmBrowser

    Protected Friend Cancelled As Boolean = False

    Private _browser As ChromiumWebBrowser

    ''' <summary>
    ''' Loads the authorisation page and clears any earlier PIN.
    ''' </summary>
    Public Sub NavigateTo(ByVal Url As String)
        ___PSDebug.EnterMethod(Url)
        InitialiseBrowser()
        txtPIN.Text = ""
        Cancelled = False
        _browser.Load(Url)
        ___PSDebug.ExitMethod()
    End Sub

    Private Sub InitialiseBrowser()
        ' The browser is created only once, so repeated calls reuse it.
        If _browser Is Nothing Then
            _browser = New ChromiumWebBrowser("about:blank") With {.ActivateBrowserOnCreation = True}
            _browser.Dock = DockStyle.Fill
            Me.Controls.Add(Me._browser)
            _browser.BringToFront()
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Cancelled = False
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub frmBrowser_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close that is not the PIN's confirmation cancels the sign-in.
        If Me.DialogResult <> DialogResult.OK Then
            Me.Cancelled = True
        End If
    End Sub

End Class
