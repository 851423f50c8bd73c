<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.lblMess = New System.Windows.Forms.Label()
        Me.pbAlarm1 = New System.Windows.Forms.PictureBox()
        Me.pbAlarm2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.lblSerial = New System.Windows.Forms.Label()
        Me.pbMsg1 = New System.Windows.Forms.PictureBox()
        Me.pbMsg2 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbAlarm1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbAlarm2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbMsg1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbMsg2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Futura Bk BT", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(1, 7)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(204, 35)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "MONITORING" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(390, 11)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(65, 65)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "CalvaDex"
        Me.NotifyIcon1.Visible = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.Color.Gray
        Me.cmdOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOk.ForeColor = System.Drawing.Color.White
        Me.cmdOk.Image = CType(resources.GetObject("cmdOk.Image"), System.Drawing.Image)
        Me.cmdOk.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOk.Location = New System.Drawing.Point(186, 189)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(93, 63)
        Me.cmdOk.TabIndex = 37
        Me.cmdOk.Tag = ""
        Me.cmdOk.Text = "OK"
        Me.cmdOk.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdOk.UseVisualStyleBackColor = False
        '
        'Timer2
        '
        Me.Timer2.Interval = 30000
        '
        'lblMess
        '
        Me.lblMess.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMess.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblMess.Location = New System.Drawing.Point(61, 98)
        Me.lblMess.Name = "lblMess"
        Me.lblMess.Size = New System.Drawing.Size(344, 79)
        Me.lblMess.TabIndex = 38
        Me.lblMess.Text = "MESSAGGIO"
        Me.lblMess.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbAlarm1
        '
        Me.pbAlarm1.Image = CType(resources.GetObject("pbAlarm1.Image"), System.Drawing.Image)
        Me.pbAlarm1.Location = New System.Drawing.Point(4, 112)
        Me.pbAlarm1.Name = "pbAlarm1"
        Me.pbAlarm1.Size = New System.Drawing.Size(50, 50)
        Me.pbAlarm1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbAlarm1.TabIndex = 39
        Me.pbAlarm1.TabStop = False
        Me.pbAlarm1.Visible = False
        '
        'pbAlarm2
        '
        Me.pbAlarm2.Image = CType(resources.GetObject("pbAlarm2.Image"), System.Drawing.Image)
        Me.pbAlarm2.Location = New System.Drawing.Point(412, 112)
        Me.pbAlarm2.Name = "pbAlarm2"
        Me.pbAlarm2.Size = New System.Drawing.Size(50, 50)
        Me.pbAlarm2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbAlarm2.TabIndex = 40
        Me.pbAlarm2.TabStop = False
        Me.pbAlarm2.Visible = False
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(208, 2)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(149, 45)
        Me.PictureBox4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox4.TabIndex = 41
        Me.PictureBox4.TabStop = False
        '
        'lblSerial
        '
        Me.lblSerial.Font = New System.Drawing.Font("Futura Bk BT", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSerial.ForeColor = System.Drawing.Color.LightGray
        Me.lblSerial.Location = New System.Drawing.Point(208, 46)
        Me.lblSerial.Name = "lblSerial"
        Me.lblSerial.Size = New System.Drawing.Size(149, 26)
        Me.lblSerial.TabIndex = 42
        Me.lblSerial.Text = "MONITORING" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.lblSerial.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pbMsg1
        '
        Me.pbMsg1.Image = CType(resources.GetObject("pbMsg1.Image"), System.Drawing.Image)
        Me.pbMsg1.Location = New System.Drawing.Point(4, 112)
        Me.pbMsg1.Name = "pbMsg1"
        Me.pbMsg1.Size = New System.Drawing.Size(50, 50)
        Me.pbMsg1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbMsg1.TabIndex = 43
        Me.pbMsg1.TabStop = False
        Me.pbMsg1.Visible = False
        '
        'pbMsg2
        '
        Me.pbMsg2.Image = CType(resources.GetObject("pbMsg2.Image"), System.Drawing.Image)
        Me.pbMsg2.Location = New System.Drawing.Point(412, 112)
        Me.pbMsg2.Name = "pbMsg2"
        Me.pbMsg2.Size = New System.Drawing.Size(50, 50)
        Me.pbMsg2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbMsg2.TabIndex = 44
        Me.pbMsg2.TabStop = False
        Me.pbMsg2.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.DimGray
        Me.ClientSize = New System.Drawing.Size(464, 86)
        Me.Controls.Add(Me.pbMsg2)
        Me.Controls.Add(Me.pbMsg1)
        Me.Controls.Add(Me.lblSerial)
        Me.Controls.Add(Me.PictureBox4)
        Me.Controls.Add(Me.pbAlarm2)
        Me.Controls.Add(Me.pbAlarm1)
        Me.Controls.Add(Me.lblMess)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CalvaDex"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbAlarm1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbAlarm2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbMsg1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbMsg2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents lblMess As System.Windows.Forms.Label
    Friend WithEvents pbAlarm1 As System.Windows.Forms.PictureBox
    Friend WithEvents pbAlarm2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents lblSerial As System.Windows.Forms.Label
    Friend WithEvents pbMsg1 As System.Windows.Forms.PictureBox
    Friend WithEvents pbMsg2 As System.Windows.Forms.PictureBox
End Class
