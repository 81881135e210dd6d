<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFacebookBrowser
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <Global.System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                Me._browser.GetBrowser.CloseBrowser(True)
                Me._browser.Dispose()
                components.Dispose()
                _closeTimer?.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFacebookBrowser))
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblAuthRequired = New System.Windows.Forms.Label()
        Me.tmrOKCountdown = New System.Windows.Forms.Timer(Me.components)
        Me.cmdContinueFB = New System.Windows.Forms.Button()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
                Or System.Windows.Forms.AnchorStyles.Top), System.Windows.Forms.AnchorStyles)
        Me.lblInfo.Location = New System.Drawing.Point(15, 243)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(1003, 13)
        Me.lblInfo.TabIndex = 1
        Me.lblInfo.Text = "A connection to the internet could not be established"
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblInfo.Visible = False
        '
        'lblAuthRequired
        '
        Me.lblAuthRequired.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right) _
                Or System.Windows.Forms.AnchorStyles.Top), System.Windows.Forms.AnchorStyles)
        Me.lblAuthRequired.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAuthRequired.Location = New System.Drawing.Point(12, 154)
        Me.lblAuthRequired.Name = "lblAuthRequired"
        Me.lblAuthRequired.Size = New System.Drawing.Size(1006, 72)
        Me.lblAuthRequired.TabIndex = 8
        Me.lblAuthRequired.Text = "You need to login to Facebook to authorise this application to post on your behalf" &
    "."
        Me.lblAuthRequired.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tmrOKCountdown
        '
        Me.tmrOKCountdown.Interval = 1000
        '
        'cmdContinueFB
        '
        Me.cmdContinueFB.BackgroundImage = CType(resources.GetObject("cmdContinueFB.BackgroundImage"), System.Drawing.Image)
        Me.cmdContinueFB.Location = New System.Drawing.Point(407, 277)
        Me.cmdContinueFB.Name = "cmdContinueFB"
        Me.cmdContinueFB.Size = New System.Drawing.Size(217, 36)
        Me.cmdContinueFB.TabIndex = 9
        Me.cmdContinueFB.UseVisualStyleBackColor = True
        '
        'lblClose
        '
        Me.lblClose.AutoSize = True
        Me.lblClose.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClose.Location = New System.Drawing.Point(399, 386)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Size = New System.Drawing.Size(233, 19)
        Me.lblClose.TabIndex = 10
        Me.lblClose.Text = "This window will close in 03:00"
        '
        'frmFacebookBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1030, 626)
        Me.Controls.Add(Me.lblClose)
        Me.Controls.Add(Me.cmdContinueFB)
        Me.Controls.Add(Me.lblAuthRequired)
        Me.Controls.Add(Me.lblInfo)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(640, 420)
        Me.Name = "frmFacebookBrowser"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Broadcast Radio Poster - Authentication"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents lblAuthRequired As System.Windows.Forms.Label
    Friend WithEvents tmrOKCountdown As System.Windows.Forms.Timer
    Friend WithEvents cmdContinueFB As System.Windows.Forms.Button
    Friend WithEvents lblClose As System.Windows.Forms.Label
End Class
