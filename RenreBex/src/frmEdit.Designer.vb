<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEdit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEdit))
        Me.lblText = New System.Windows.Forms.Label()
        Me.rtfText = New System.Windows.Forms.RichTextBox()
        Me.cmsRTF = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRTFCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRTFCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRTFPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnPost = New System.Windows.Forms.Button()
        Me.pnlBanner = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.picBrLogo = New System.Windows.Forms.PictureBox()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.picImage = New System.Windows.Forms.PictureBox()
        Me.fraDestination = New System.Windows.Forms.GroupBox()
        Me.cboPages = New System.Windows.Forms.ComboBox()
        Me.optPage = New System.Windows.Forms.RadioButton()
        Me.optWall = New System.Windows.Forms.RadioButton()
        Me.fraImage = New System.Windows.Forms.GroupBox()
        Me.cmsRTF.SuspendLayout()
        Me.pnlBanner.SuspendLayout()
        CType(Me.picBrLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraDestination.SuspendLayout()
        Me.fraImage.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblText
        '
        Me.lblText.AutoSize = True
        Me.lblText.Location = New System.Drawing.Point(7, 70)
        Me.lblText.Name = "lblText"
        Me.lblText.Size = New System.Drawing.Size(150, 13)
        Me.lblText.TabIndex = 0
        Me.lblText.Text = "Text to post / Image Caption:"
        '
        'rtfText
        '
        Me.rtfText.Location = New System.Drawing.Point(10, 86)
        Me.rtfText.Name = "rtfText"
        Me.rtfText.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.rtfText.Size = New System.Drawing.Size(375, 103)
        Me.rtfText.TabIndex = 2
        Me.rtfText.Text = ""
        '
        'cmsRTF
        '
        Me.cmsRTF.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRTFCut, Me.mnuRTFCopy, Me.mnuRTFPaste})
        Me.cmsRTF.Name = "cmdRTF"
        Me.cmsRTF.Size = New System.Drawing.Size(145, 70)
        '
        'mnuRTFCut
        '
        Me.mnuRTFCut.Image = CType(resources.GetObject("mnuRTFCut.Image"), System.Drawing.Image)
        Me.mnuRTFCut.Name = "mnuRTFCut"
        Me.mnuRTFCut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.mnuRTFCut.Size = New System.Drawing.Size(144, 22)
        Me.mnuRTFCut.Text = "Cu&t"
        '
        'mnuRTFCopy
        '
        Me.mnuRTFCopy.Image = CType(resources.GetObject("mnuRTFCopy.Image"), System.Drawing.Image)
        Me.mnuRTFCopy.Name = "mnuRTFCopy"
        Me.mnuRTFCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.mnuRTFCopy.Size = New System.Drawing.Size(144, 22)
        Me.mnuRTFCopy.Text = "Copy"
        '
        'mnuRTFPaste
        '
        Me.mnuRTFPaste.Image = CType(resources.GetObject("mnuRTFPaste.Image"), System.Drawing.Image)
        Me.mnuRTFPaste.Name = "mnuRTFPaste"
        Me.mnuRTFPaste.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.mnuRTFPaste.Size = New System.Drawing.Size(144, 22)
        Me.mnuRTFPaste.Text = "Paste"
        '
        'btnPost
        '
        Me.btnPost.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPost.Image = CType(resources.GetObject("btnPost.Image"), System.Drawing.Image)
        Me.btnPost.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPost.Location = New System.Drawing.Point(308, 404)
        Me.btnPost.Name = "btnPost"
        Me.btnPost.Padding = New System.Windows.Forms.Padding(2, 0, 5, 0)
        Me.btnPost.Size = New System.Drawing.Size(77, 26)
        Me.btnPost.TabIndex = 5
        Me.btnPost.Text = " Post"
        Me.btnPost.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnPost.UseMnemonic = False
        Me.btnPost.UseVisualStyleBackColor = True
        '
        'pnlBanner
        '
        Me.pnlBanner.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBanner.BackColor = System.Drawing.Color.White
        Me.pnlBanner.Controls.Add(Me.Label5)
        Me.pnlBanner.Controls.Add(Me.picBrLogo)
        Me.pnlBanner.Controls.Add(Me.picLogo)
        Me.pnlBanner.Location = New System.Drawing.Point(0, 0)
        Me.pnlBanner.Name = "pnlBanner"
        Me.pnlBanner.Size = New System.Drawing.Size(397, 60)
        Me.pnlBanner.TabIndex = 14
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(59, Byte), Integer), CType(CType(91, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.Label5.Location = New System.Drawing.Point(72, 23)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(174, 23)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "Post to Facebook"
        '
        'picBrLogo
        '
        Me.picBrLogo.Image = CType(resources.GetObject("picBrLogo.Image"), System.Drawing.Image)
        Me.picBrLogo.Location = New System.Drawing.Point(14, 14)
        Me.picBrLogo.Name = "picBrLogo"
        Me.picBrLogo.Size = New System.Drawing.Size(49, 32)
        Me.picBrLogo.TabIndex = 19
        Me.picBrLogo.TabStop = False
        '
        'picLogo
        '
        Me.picLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(342, 6)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(48, 48)
        Me.picLogo.TabIndex = 0
        Me.picLogo.TabStop = False
        '
        'picImage
        '
        Me.picImage.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.picImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picImage.Image = CType(resources.GetObject("picImage.Image"), System.Drawing.Image)
        Me.picImage.Location = New System.Drawing.Point(26, 19)
        Me.picImage.Name = "picImage"
        Me.picImage.Size = New System.Drawing.Size(64, 64)
        Me.picImage.TabIndex = 16
        Me.picImage.TabStop = False
        '
        'fraDestination
        '
        Me.fraDestination.Controls.Add(Me.cboPages)
        Me.fraDestination.Controls.Add(Me.optPage)
        Me.fraDestination.Controls.Add(Me.optWall)
        Me.fraDestination.Location = New System.Drawing.Point(10, 195)
        Me.fraDestination.Name = "fraDestination"
        Me.fraDestination.Size = New System.Drawing.Size(375, 96)
        Me.fraDestination.TabIndex = 17
        Me.fraDestination.TabStop = False
        Me.fraDestination.Text = "Destination"
        '
        'cboPages
        '
        Me.cboPages.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPages.FormattingEnabled = True
        Me.cboPages.Location = New System.Drawing.Point(26, 65)
        Me.cboPages.Name = "cboPages"
        Me.cboPages.Size = New System.Drawing.Size(320, 21)
        Me.cboPages.TabIndex = 2
        '
        'optPage
        '
        Me.optPage.AutoSize = True
        Me.optPage.Location = New System.Drawing.Point(26, 42)
        Me.optPage.Name = "optPage"
        Me.optPage.Size = New System.Drawing.Size(53, 17)
        Me.optPage.TabIndex = 1
        Me.optPage.Text = "Page:"
        Me.optPage.UseVisualStyleBackColor = True
        '
        'optWall
        '
        Me.optWall.AutoSize = True
        Me.optWall.Checked = True
        Me.optWall.Location = New System.Drawing.Point(26, 19)
        Me.optWall.Name = "optWall"
        Me.optWall.Size = New System.Drawing.Size(45, 17)
        Me.optWall.TabIndex = 0
        Me.optWall.TabStop = True
        Me.optWall.Text = "Wall"
        Me.optWall.UseVisualStyleBackColor = True
        '
        'fraImage
        '
        Me.fraImage.Controls.Add(Me.picImage)
        Me.fraImage.Location = New System.Drawing.Point(10, 297)
        Me.fraImage.Name = "fraImage"
        Me.fraImage.Size = New System.Drawing.Size(375, 96)
        Me.fraImage.TabIndex = 18
        Me.fraImage.TabStop = False
        Me.fraImage.Text = "Image"
        '
        'frmEdit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(397, 441)
        Me.Controls.Add(Me.fraImage)
        Me.Controls.Add(Me.fraDestination)
        Me.Controls.Add(Me.pnlBanner)
        Me.Controls.Add(Me.rtfText)
        Me.Controls.Add(Me.lblText)
        Me.Controls.Add(Me.btnPost)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(640, 480)
        Me.MinimumSize = New System.Drawing.Size(320, 212)
        Me.Name = "frmEdit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Broadcast Radio Poster"
        Me.cmsRTF.ResumeLayout(False)
        Me.pnlBanner.ResumeLayout(False)
        Me.pnlBanner.PerformLayout()
        CType(Me.picBrLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraDestination.ResumeLayout(False)
        Me.fraDestination.PerformLayout()
        Me.fraImage.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblText As System.Windows.Forms.Label
    Friend WithEvents rtfText As System.Windows.Forms.RichTextBox
    Friend WithEvents cmsRTF As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRTFCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRTFCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnPost As System.Windows.Forms.Button
    Friend WithEvents mnuRTFPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlBanner As Panel
    Friend WithEvents Label5 As Label
    Friend WithEvents picBrLogo As PictureBox
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents picImage As PictureBox
    Friend WithEvents fraDestination As GroupBox
    Friend WithEvents cboPages As ComboBox
    Friend WithEvents optPage As RadioButton
    Friend WithEvents optWall As RadioButton
    Friend WithEvents fraImage As GroupBox
End Class
