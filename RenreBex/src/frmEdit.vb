' Collects text to post and a target (the wall, or a page named in cboPages), and sets
' DialogResult to OK only when btnPost_Click accepts the input. A caller fills the box through
' SetText and sets HasImage so that a post with an image may have no text.
Imports System.Windows.Forms

Public Class frmEdit
    Public HasImage As Boolean
    Private Sub rtfText_MouseDown(sender As Object, e As MouseEventArgs) Handles rtfText.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' Cut and Copy are enabled only when text is selected, and Paste only when the
            ' clipboard holds text.
            mnuRTFCut.Enabled = (rtfText.SelectionLength <> 0)
            mnuRTFCopy.Enabled = mnuRTFCut.Enabled
            mnuRTFPaste.Enabled = Clipboard.ContainsText
            cmsRTF.Show(PointToScreen(e.Location) + rtfText.Location)
        End If
    End Sub

    Private Sub rtfText_TextChanged(sender As Object, e As System.EventArgs) Handles rtfText.TextChanged
    End Sub

    Private Sub frmEdit_Load(sender As Object, e As EventArgs) _
     Handles MyBase.Load
        ' Enable Double Buffering
        Me.SetStyle( _
               ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Sub SetText(ByRef sText As String)
        rtfText.Text = sText
    End Sub

    Private Sub mnuRTFCut_Click(sender As Object, e As System.EventArgs) Handles mnuRTFCut.Click
        rtfText.Cut()
    End Sub

    Private Sub mnuRTFCopy_Click(sender As Object, e As System.EventArgs) Handles mnuRTFCopy.Click
        rtfText.Copy()
    End Sub

    Private Sub mnuRTFPaste_Click(sender As Object, e As System.EventArgs) Handles mnuRTFPaste.Click
        rtfText.Paste()
    End Sub

    Private Sub btnPost_Click(sender As System.Object, e As System.EventArgs) Handles btnPost.Click
        ' A page must be named when posting to a page; an entry of only spaces counts as empty.
        If optPage.Checked AndAlso cboPages.Text.Trim().Length = 0 Then
            MsgBox("Please select a page to post to.", MsgBoxStyle.Exclamation)
        Else
            If HasImage OrElse rtfText.Text.Trim().Length <> 0 Then
                DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Hide()
            Else
                MsgBox("Please enter some text to post.", MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles both options, so the page list is enabled only while the page option is checked.
    ''' </summary>
    Private Sub optPage_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles optPage.CheckedChanged, optWall.CheckedChanged
        cboPages.Enabled = optPage.Checked
    End Sub
End Class
