' Test driver: runs RenreBex's own modMain.Main with this process's command line, while a second
' thread plays the user through the steps in the environment variable DRIVER_STEPS, separated by
' "|". A step is FORM:ACTION[=VALUE]; it waits for that window, acts on it and prints what it saw.
Imports System.Reflection
Imports System.Threading
Imports RenreBex

Module Driver

    ''' <summary>
    ''' Starts the simulated user before calling modMain.Main. After Main returns, prints the final
    ''' status label and the debug log path for the tests to match.
    ''' </summary>
    Sub Main()
        Dim user As New Thread(AddressOf Play) With {.IsBackground = True}
        user.Start(Environment.GetEnvironmentVariable("DRIVER_STEPS"))
        modMain.Main()
        ' mfrmFacebook is a private static field of modMain, so it is read by reflection. If it is
        ' Nothing, STATUS is printed with nothing after it.
        Dim status = CType(GetType(modMain).GetField("mfrmFacebook", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), frmFacebook)
        Console.WriteLine("STATUS " & If(status Is Nothing, "", status.lblInfo.Text))
        Console.WriteLine("LOG " & ___PSDebug.DebugPath)
    End Sub

    Private Sub Play(steps As Object)
        ' steps & "" turns an unset variable into "", which gives no steps. Empty entries from a
        ' doubled "|" are dropped.
        For Each stepText As String In CStr(steps & "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim formName As String = stepText.Split(":"c)(0)
            ' Everything after the first ":" is the action. For example, "frmEdit:page=1002" gives
            ' form "frmEdit", action "page=1002" and value "1002", and Act then receives "page".
            Dim action As String = stepText.Substring(formName.Length + 1)
            Dim value As String = If(action.Contains("="), action.Substring(action.IndexOf("=") + 1), "")
            ' If a window never appears, MISSING is printed and the remaining steps are skipped.
            Dim form As Form = WaitFor(formName)
            If form Is Nothing Then
                Console.WriteLine("MISSING " & formName)
                Exit Sub
            End If
            form.Invoke(Sub() Act(form, action.Split("="c)(0), value))
            ' Lets the window react to the action before the next step looks for a form.
            Thread.Sleep(300)
        Next
    End Sub

    Private Function WaitFor(formName As String) As Form
        ' 600 tries about 100 ms apart give each window roughly a minute to appear.
        For tries As Integer = 1 To 600
            Try
                ' The list is copied before the loop. An InvalidOperationException from OpenForms
                ' changing on the UI thread is swallowed, and the next try polls again.
                For Each form As Form In Application.OpenForms.Cast(Of Form).ToList
                    ' "msg" matches any visible message box by its type name, whatever the form's
                    ' name.
                    If form.Visible AndAlso (form.Name = formName OrElse (formName = "msg" AndAlso form.GetType.Name = "MessageBoxForm")) Then
                        ' Mono marks a window visible before its Load event has run.
                        Thread.Sleep(500)
                        Return form
                    End If
                Next
            Catch ex As InvalidOperationException
            End Try
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Private Sub Act(form As Form, action As String, value As String)
        Select Case action
            Case "continue"
                CType(form, frmFacebookBrowser).cmdContinueFB.PerformClick()
            Case "close"
                ' The message box text is printed only when the form's type has a private
                ' msgbox_text field; the close happens either way.
                Dim text = form.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If text IsNot Nothing Then Console.WriteLine("MSG " & CStr(text.GetValue(form)))
                form.Close()
            Case Else
                ' Every other action assumes the window is an frmEdit, and CType fails otherwise.
                Dim edit = CType(form, frmEdit)
                Select Case action
                    Case "show"
                        ' titleInk: the banner title's pixels drawn opaque in its text colour.
                        Dim title As New Drawing.Bitmap(edit.Label5.Width, edit.Label5.Height)
                        edit.Label5.DrawToBitmap(title, New Drawing.Rectangle(Drawing.Point.Empty, title.Size))
                        ' Counts pixels exactly equal to the label's fore colour at full alpha. A
                        ' title drawn with no visible text gives 0, which the job test's
                        ' titleInk=[1-9] rejects.
                        Dim ink As Integer = Enumerable.Range(0, title.Width * title.Height).Count(Function(i) title.GetPixel(i Mod title.Width, i \ title.Width).ToArgb = Drawing.Color.FromArgb(255, edit.Label5.ForeColor).ToArgb)
                        ' Newlines are printed as "\n" so that each EDIT report stays on one
                        ' output line.
                        Console.WriteLine($"EDIT text={edit.rtfText.Text.Replace(vbLf, "\n")} image={edit.HasImage} wall={edit.optWall.Checked} page={edit.cboPages.SelectedValue} pages={edit.cboPages.Items.Count} pageEnabled={edit.optPage.Enabled} titleInk={ink}")
                    Case "text"
                        edit.rtfText.Text = value
                    Case "wall"
                        edit.optWall.Checked = True
                    Case "page"
                        edit.optPage.Checked = True
                        ' An empty value clears the page selection. Otherwise the value is set as
                        ' a Decimal.
                        If value = "" Then edit.cboPages.SelectedIndex = -1 Else edit.cboPages.SelectedValue = CDec(value)
                    Case "select"
                        edit.rtfText.Select(0, CInt(value))
                    Case "rightclick"
                        ' OnMouseDown is protected, so it is called by reflection to fake a
                        ' right-click at (5,5) inside the text box.
                        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(edit.rtfText, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
                        ' atClick checks that the menu opened at the click point, mapped to screen
                        ' coordinates.
                        Dim at = edit.PointToScreen(edit.rtfText.Location + New Drawing.Size(5, 5))
                        Console.WriteLine($"MENU visible={edit.cmsRTF.Visible} atClick={edit.cmsRTF.Bounds.Location = at} cut={edit.mnuRTFCut.Enabled} copy={edit.mnuRTFCopy.Enabled} paste={edit.mnuRTFPaste.Enabled}")
                        edit.cmsRTF.Close()
                    Case "post"
                        ' BeginInvoke queues the click instead of running it inside this Invoke.
                        ' Act then returns, so the player thread is not held while the post runs
                        ' and shows its message box.
                        form.BeginInvoke(Sub() edit.btnPost.PerformClick())
                End Select
        End Select
    End Sub

End Module
