<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMainR
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMainR))
        Me.PictureBoxWebCam = New System.Windows.Forms.PictureBox()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.tmrScatta = New System.Windows.Forms.Timer(Me.components)
        Me.cmdAdvanced = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdImport = New System.Windows.Forms.Button()
        Me.cmdExport = New System.Windows.Forms.Button()
        Me.cmdSettings = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbxRotateType = New System.Windows.Forms.ComboBox()
        Me.cbxSources = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdCattura = New System.Windows.Forms.Button()
        Me.cmdAbout = New System.Windows.Forms.Button()
        Me.dynamicDotNetTwain1 = New Dynamsoft.DotNet.TWAIN.DynamicDotNetTwain()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        CType(Me.PictureBoxWebCam, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBoxWebCam
        '
        Me.PictureBoxWebCam.BackColor = System.Drawing.Color.Black
        Me.PictureBoxWebCam.Location = New System.Drawing.Point(6, 58)
        Me.PictureBoxWebCam.Name = "PictureBoxWebCam"
        Me.PictureBoxWebCam.Size = New System.Drawing.Size(199, 267)
        Me.PictureBoxWebCam.TabIndex = 0
        Me.PictureBoxWebCam.TabStop = False
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.FileName = "doc1"
        '
        'cmdAdvanced
        '
        Me.cmdAdvanced.BackColor = System.Drawing.Color.FromArgb(64, 64, 64)
        Me.cmdAdvanced.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(154, 154, 154)
        Me.cmdAdvanced.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.cmdAdvanced.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.cmdAdvanced.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAdvanced.Font = New System.Drawing.Font("Berlin Sans FB", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdvanced.ForeColor = System.Drawing.Color.Silver
        Me.cmdAdvanced.Image = My.Resources.invisible_revert_icon_32
        Me.cmdAdvanced.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAdvanced.Location = New System.Drawing.Point(355, 6)
        Me.cmdAdvanced.Name = "cmdAdvanced"
        Me.cmdAdvanced.Size = New System.Drawing.Size(141, 48)
        Me.cmdAdvanced.TabIndex = 8
        Me.cmdAdvanced.Text = "Show Advanced"
        Me.cmdAdvanced.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAdvanced.UseVisualStyleBackColor = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(2, 6)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(242, 49)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 12
        Me.PictureBox1.TabStop = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.cmdImport)
        Me.GroupBox1.Controls.Add(Me.cmdExport)
        Me.GroupBox1.Controls.Add(Me.cmdSettings)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cbxRotateType)
        Me.GroupBox1.Controls.Add(Me.cbxSources)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cmdExit)
        Me.GroupBox1.Controls.Add(Me.cmdCattura)
        Me.GroupBox1.Controls.Add(Me.cmdAbout)
        Me.GroupBox1.Font = New System.Drawing.Font("Segoe UI", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.Color.Silver
        Me.GroupBox1.Location = New System.Drawing.Point(510, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(169, 319)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Advanced"
        Me.GroupBox1.Visible = False
        '
        'cmdImport
        '
        Me.cmdImport.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdImport.BackColor = System.Drawing.Color.FromArgb(64, 64, 64)
        Me.cmdImport.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(154, 154, 154)
        Me.cmdImport.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.cmdImport.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.cmdImport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdImport.Font = New System.Drawing.Font("Berlin Sans FB", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdImport.Image = CType(resources.GetObject("cmdImport.Image"), System.Drawing.Image)
        Me.cmdImport.Location = New System.Drawing.Point(140, 90)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(19, 19)
        Me.cmdImport.TabIndex = 60
        Me.cmdImport.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdImport.UseVisualStyleBackColor = False
        '
        'cmdExport
        '
        Me.cmdExport.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdExport.BackColor = System.Drawing.Color.FromArgb(64, 64, 64)
        Me.cmdExport.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(154, 154, 154)
        Me.cmdExport.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.cmdExport.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.cmdExport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdExport.Font = New System.Drawing.Font("Berlin Sans FB", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdExport.Image = CType(resources.GetObject("cmdExport.Image"), System.Drawing.Image)
        Me.cmdExport.Location = New System.Drawing.Point(140, 69)
        Me.cmdExport.Name = "cmdExport"
        Me.cmdExport.Size = New System.Drawing.Size(19, 19)
        Me.cmdExport.TabIndex = 59
        Me.cmdExport.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdExport.UseVisualStyleBackColor = False
        '
        'cmdSettings
        '
        Me.cmdSettings.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdSettings.BackColor = System.Drawing.Color.FromArgb(64, 64, 64)
        Me.cmdSettings.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(154, 154, 154)
        Me.cmdSettings.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.cmdSettings.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.cmdSettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSettings.Font = New System.Drawing.Font("Berlin Sans FB", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSettings.Image = CType(resources.GetObject("cmdSettings.Image"), System.Drawing.Image)
        Me.cmdSettings.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSettings.Location = New System.Drawing.Point(11, 70)
        Me.cmdSettings.Name = "cmdSettings"
        Me.cmdSettings.Size = New System.Drawing.Size(126, 38)
        Me.cmdSettings.TabIndex = 58
        Me.cmdSettings.Text = "Settings"
        Me.cmdSettings.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSettings.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Berlin Sans FB", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(13, 246)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 13)
        Me.Label3.TabIndex = 57
        Me.Label3.Text = "Rotate:"
        '
        'cbxRotateType
        '
        Me.cbxRotateType.BackColor = System.Drawing.Color.Black
        Me.cbxRotateType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxRotateType.Enabled = False
        Me.cbxRotateType.ForeColor = System.Drawing.Color.White
        Me.cbxRotateType.FormattingEnabled = True
        Me.cbxRotateType.Location = New System.Drawing.Point(13, 262)
        Me.cbxRotateType.Name = "cbxRotateType"
        Me.cbxRotateType.Size = New System.Drawing.Size(140, 20)
        Me.cbxRotateType.TabIndex = 56
        '
        'cbxSources
        '
        Me.cbxSources.BackColor = System.Drawing.Color.Black
        Me.cbxSources.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxSources.ForeColor = System.Drawing.Color.White
        Me.cbxSources.FormattingEnabled = True
        Me.cbxSources.Location = New System.Drawing.Point(13, 221)
        Me.cbxSources.Name = "cbxSources"
        Me.cbxSources.Size = New System.Drawing.Size(140, 20)
        Me.cbxSources.TabIndex = 55
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Berlin Sans FB", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 201)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(81, 13)
        Me.Label1.TabIndex = 54
        Me.Label1.Text = "Webcam Source:"
        '
        'cmdExit
        '
        Me.cmdExit.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdExit.BackColor = System.Drawing.Color.FromArgb(64, 64, 64)
        Me.cmdExit.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(154, 154, 154)
        Me.cmdExit.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.cmdExit.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.cmdExit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdExit.Font = New System.Drawing.Font("Berlin Sans FB", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdExit.ForeColor = System.Drawing.Color.Red
        Me.cmdExit.Image = CType(resources.GetObject("cmdExit.Image"), System.Drawing.Image)
        Me.cmdExit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdExit.Location = New System.Drawing.Point(11, 154)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(147, 38)
        Me.cmdExit.TabIndex = 53
        Me.cmdExit.Text = "Exit"
        Me.cmdExit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdExit.UseVisualStyleBackColor = False
        '
        'cmdCattura
        '
        Me.cmdCattura.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdCattura.BackColor = System.Drawing.Color.FromArgb(64, 64, 64)
        Me.cmdCattura.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(154, 154, 154)
        Me.cmdCattura.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.cmdCattura.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.cmdCattura.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCattura.Font = New System.Drawing.Font("Berlin Sans FB", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCattura.Image = CType(resources.GetObject("cmdCattura.Image"), System.Drawing.Image)
        Me.cmdCattura.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCattura.Location = New System.Drawing.Point(11, 28)
        Me.cmdCattura.Name = "cmdCattura"
        Me.cmdCattura.Size = New System.Drawing.Size(147, 38)
        Me.cmdCattura.TabIndex = 51
        Me.cmdCattura.Text = "Snap IT!"
        Me.cmdCattura.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdCattura.UseVisualStyleBackColor = False
        '
        'cmdAbout
        '
        Me.cmdAbout.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdAbout.BackColor = System.Drawing.Color.FromArgb(64, 64, 64)
        Me.cmdAbout.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(154, 154, 154)
        Me.cmdAbout.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.cmdAbout.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.cmdAbout.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAbout.Font = New System.Drawing.Font("Berlin Sans FB", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAbout.Image = CType(resources.GetObject("cmdAbout.Image"), System.Drawing.Image)
        Me.cmdAbout.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAbout.Location = New System.Drawing.Point(11, 112)
        Me.cmdAbout.Name = "cmdAbout"
        Me.cmdAbout.Size = New System.Drawing.Size(147, 38)
        Me.cmdAbout.TabIndex = 52
        Me.cmdAbout.Text = "About..."
        Me.cmdAbout.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAbout.UseVisualStyleBackColor = False
        '
        'dynamicDotNetTwain1
        '
        Me.dynamicDotNetTwain1.AnnotationFillColor = System.Drawing.Color.Black
        Me.dynamicDotNetTwain1.AnnotationPen = Nothing
        Me.dynamicDotNetTwain1.AnnotationTextColor = System.Drawing.Color.Black
        Me.dynamicDotNetTwain1.AnnotationTextFont = Nothing
        Me.dynamicDotNetTwain1.BackColor = System.Drawing.Color.Black
        Me.dynamicDotNetTwain1.BackgroundColor = 0
        Me.dynamicDotNetTwain1.BackgroundFillColor = 0
        Me.dynamicDotNetTwain1.Enabled = False
        Me.dynamicDotNetTwain1.IfShowCancelDialogWhenImageTransfer = False
        Me.dynamicDotNetTwain1.IfShowPrintUI = False
        Me.dynamicDotNetTwain1.IfThrowException = False
        Me.dynamicDotNetTwain1.Location = New System.Drawing.Point(297, 57)
        Me.dynamicDotNetTwain1.LogLevel = CType(1, Short)
        Me.dynamicDotNetTwain1.Margin = New System.Windows.Forms.Padding(0)
        Me.dynamicDotNetTwain1.Name = "dynamicDotNetTwain1"
        Me.dynamicDotNetTwain1.PDFConvertMode = Dynamsoft.DotNet.TWAIN.Enums.EnumPDFConvertMode.PDFT_TEXT_IMAGE_SEPERATED_MODE
        Me.dynamicDotNetTwain1.PDFMarginBottom = CType(0UI, UInteger)
        Me.dynamicDotNetTwain1.PDFMarginLeft = CType(0UI, UInteger)
        Me.dynamicDotNetTwain1.PDFMarginRight = CType(0UI, UInteger)
        Me.dynamicDotNetTwain1.PDFMarginTop = CType(0UI, UInteger)
        Me.dynamicDotNetTwain1.PDFXConformance = CType(0UI, UInteger)
        Me.dynamicDotNetTwain1.ProductFamily = "Dynamic .NET TWAIN (.NET Framewor"
        Me.dynamicDotNetTwain1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.dynamicDotNetTwain1.Size = New System.Drawing.Size(199, 267)
        Me.dynamicDotNetTwain1.TabIndex = 13
        Me.dynamicDotNetTwain1.VScrollBar = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(254, 199, 199)
        Me.Panel1.Location = New System.Drawing.Point(105, 57)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1, 267)
        Me.Panel1.TabIndex = 15
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(254, 199, 199)
        Me.Panel2.Location = New System.Drawing.Point(6, 191)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(199, 1)
        Me.Panel2.TabIndex = 16
        '
        'txtMessage
        '
        Me.txtMessage.BackColor = System.Drawing.Color.Gray
        Me.txtMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMessage.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMessage.ForeColor = System.Drawing.Color.LightGray
        Me.txtMessage.Location = New System.Drawing.Point(6, 327)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(490, 35)
        Me.txtMessage.TabIndex = 17
        '
        'frmMainR
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Black
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(683, 359)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtMessage)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.dynamicDotNetTwain1)
        Me.Controls.Add(Me.PictureBoxWebCam)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.cmdAdvanced)
        Me.Controls.Add(Me.GroupBox1)
        Me.Font = New System.Drawing.Font("Segoe UI", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMainR"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OptiCrop"
        CType(Me.PictureBoxWebCam, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PictureBoxWebCam As System.Windows.Forms.PictureBox
    Friend WithEvents tmrScatta As System.Windows.Forms.Timer
    Friend WithEvents cmdAdvanced As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents dynamicDotNetTwain1 As Dynamsoft.DotNet.TWAIN.DynamicDotNetTwain
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cmdSettings As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbxRotateType As System.Windows.Forms.ComboBox
    Friend WithEvents cbxSources As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdCattura As System.Windows.Forms.Button
    Friend WithEvents cmdAbout As System.Windows.Forms.Button
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents cmdExport As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
End Class
