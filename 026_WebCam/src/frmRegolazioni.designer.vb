<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegolazioni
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
        Me.flpRighe = New System.Windows.Forms.FlowLayoutPanel()
        Me.pnlLuminosita = New System.Windows.Forms.Panel()
        Me.lblLuminosita = New System.Windows.Forms.Label()
        Me.trkLuminosita = New System.Windows.Forms.TrackBar()
        Me.nudLuminosita = New System.Windows.Forms.NumericUpDown()
        Me.chkLuminositaAuto = New System.Windows.Forms.CheckBox()
        Me.pnlContrasto = New System.Windows.Forms.Panel()
        Me.lblContrasto = New System.Windows.Forms.Label()
        Me.trkContrasto = New System.Windows.Forms.TrackBar()
        Me.nudContrasto = New System.Windows.Forms.NumericUpDown()
        Me.chkContrastoAuto = New System.Windows.Forms.CheckBox()
        Me.pnlTonalita = New System.Windows.Forms.Panel()
        Me.lblTonalita = New System.Windows.Forms.Label()
        Me.trkTonalita = New System.Windows.Forms.TrackBar()
        Me.nudTonalita = New System.Windows.Forms.NumericUpDown()
        Me.chkTonalitaAuto = New System.Windows.Forms.CheckBox()
        Me.pnlSaturazione = New System.Windows.Forms.Panel()
        Me.lblSaturazione = New System.Windows.Forms.Label()
        Me.trkSaturazione = New System.Windows.Forms.TrackBar()
        Me.nudSaturazione = New System.Windows.Forms.NumericUpDown()
        Me.chkSaturazioneAuto = New System.Windows.Forms.CheckBox()
        Me.pnlNitidezza = New System.Windows.Forms.Panel()
        Me.lblNitidezza = New System.Windows.Forms.Label()
        Me.trkNitidezza = New System.Windows.Forms.TrackBar()
        Me.nudNitidezza = New System.Windows.Forms.NumericUpDown()
        Me.chkNitidezzaAuto = New System.Windows.Forms.CheckBox()
        Me.pnlGamma = New System.Windows.Forms.Panel()
        Me.lblGamma = New System.Windows.Forms.Label()
        Me.trkGamma = New System.Windows.Forms.TrackBar()
        Me.nudGamma = New System.Windows.Forms.NumericUpDown()
        Me.chkGammaAuto = New System.Windows.Forms.CheckBox()
        Me.pnlControluce = New System.Windows.Forms.Panel()
        Me.lblControluce = New System.Windows.Forms.Label()
        Me.trkControluce = New System.Windows.Forms.TrackBar()
        Me.nudControluce = New System.Windows.Forms.NumericUpDown()
        Me.chkControluceAuto = New System.Windows.Forms.CheckBox()
        Me.pnlEsposizione = New System.Windows.Forms.Panel()
        Me.lblEsposizione = New System.Windows.Forms.Label()
        Me.trkEsposizione = New System.Windows.Forms.TrackBar()
        Me.nudEsposizione = New System.Windows.Forms.NumericUpDown()
        Me.chkEsposizioneAuto = New System.Windows.Forms.CheckBox()
        Me.lblTempoEsposizione = New System.Windows.Forms.Label()
        Me.grpBilanciamento = New System.Windows.Forms.GroupBox()
        Me.chkBilanciamentoAuto = New System.Windows.Forms.CheckBox()
        Me.lblRosso = New System.Windows.Forms.Label()
        Me.trkRosso = New System.Windows.Forms.TrackBar()
        Me.nudRosso = New System.Windows.Forms.NumericUpDown()
        Me.lblVerde = New System.Windows.Forms.Label()
        Me.trkVerde = New System.Windows.Forms.TrackBar()
        Me.nudVerde = New System.Windows.Forms.NumericUpDown()
        Me.lblBlu = New System.Windows.Forms.Label()
        Me.trkBlu = New System.Windows.Forms.TrackBar()
        Me.nudBlu = New System.Windows.Forms.NumericUpDown()
        Me.pnlPulsanti = New System.Windows.Forms.Panel()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnAnnulla = New System.Windows.Forms.Button()
        Me.tmrAggiorna = New System.Windows.Forms.Timer(Me.components)
        Me.flpRighe.SuspendLayout()
        Me.pnlLuminosita.SuspendLayout()
        CType(Me.trkLuminosita, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudLuminosita, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlContrasto.SuspendLayout()
        CType(Me.trkContrasto, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudContrasto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTonalita.SuspendLayout()
        CType(Me.trkTonalita, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTonalita, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSaturazione.SuspendLayout()
        CType(Me.trkSaturazione, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSaturazione, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlNitidezza.SuspendLayout()
        CType(Me.trkNitidezza, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudNitidezza, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlGamma.SuspendLayout()
        CType(Me.trkGamma, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudGamma, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlControluce.SuspendLayout()
        CType(Me.trkControluce, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudControluce, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlEsposizione.SuspendLayout()
        CType(Me.trkEsposizione, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudEsposizione, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpBilanciamento.SuspendLayout()
        CType(Me.trkRosso, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRosso, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trkVerde, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudVerde, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trkBlu, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudBlu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPulsanti.SuspendLayout()
        Me.SuspendLayout()
        '
        'flpRighe
        '
        Me.flpRighe.AutoSize = True
        Me.flpRighe.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.flpRighe.Controls.Add(Me.pnlLuminosita)
        Me.flpRighe.Controls.Add(Me.pnlContrasto)
        Me.flpRighe.Controls.Add(Me.pnlTonalita)
        Me.flpRighe.Controls.Add(Me.pnlSaturazione)
        Me.flpRighe.Controls.Add(Me.pnlNitidezza)
        Me.flpRighe.Controls.Add(Me.pnlGamma)
        Me.flpRighe.Controls.Add(Me.pnlControluce)
        Me.flpRighe.Controls.Add(Me.pnlEsposizione)
        Me.flpRighe.Controls.Add(Me.grpBilanciamento)
        Me.flpRighe.Controls.Add(Me.pnlPulsanti)
        Me.flpRighe.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpRighe.Font = New System.Drawing.Font("Berlin Sans FB", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.flpRighe.ForeColor = System.Drawing.Color.Gainsboro
        Me.flpRighe.Location = New System.Drawing.Point(12, 12)
        Me.flpRighe.Margin = New System.Windows.Forms.Padding(0)
        Me.flpRighe.Name = "flpRighe"
        Me.flpRighe.Size = New System.Drawing.Size(600, 506)
        Me.flpRighe.TabIndex = 0
        Me.flpRighe.WrapContents = False
        '
        'pnlLuminosita
        '
        Me.pnlLuminosita.Controls.Add(Me.lblLuminosita)
        Me.pnlLuminosita.Controls.Add(Me.trkLuminosita)
        Me.pnlLuminosita.Controls.Add(Me.nudLuminosita)
        Me.pnlLuminosita.Controls.Add(Me.chkLuminositaAuto)
        Me.pnlLuminosita.Location = New System.Drawing.Point(0, 0)
        Me.pnlLuminosita.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlLuminosita.Name = "pnlLuminosita"
        Me.pnlLuminosita.Size = New System.Drawing.Size(600, 36)
        Me.pnlLuminosita.TabIndex = 0
        '
        'lblLuminosita
        '
        Me.lblLuminosita.AutoSize = True
        Me.lblLuminosita.Location = New System.Drawing.Point(9, 10)
        Me.lblLuminosita.Name = "lblLuminosita"
        Me.lblLuminosita.Size = New System.Drawing.Size(63, 16)
        Me.lblLuminosita.TabIndex = 0
        Me.lblLuminosita.Text = "Brightness"
        '
        'trkLuminosita
        '
        Me.trkLuminosita.AutoSize = False
        Me.trkLuminosita.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkLuminosita.Location = New System.Drawing.Point(160, 3)
        Me.trkLuminosita.Name = "trkLuminosita"
        Me.trkLuminosita.Size = New System.Drawing.Size(230, 30)
        Me.trkLuminosita.TabIndex = 1
        Me.trkLuminosita.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudLuminosita
        '
        Me.nudLuminosita.BackColor = System.Drawing.Color.White
        Me.nudLuminosita.ForeColor = System.Drawing.Color.Black
        Me.nudLuminosita.Location = New System.Drawing.Point(396, 7)
        Me.nudLuminosita.Name = "nudLuminosita"
        Me.nudLuminosita.Size = New System.Drawing.Size(64, 22)
        Me.nudLuminosita.TabIndex = 2
        Me.nudLuminosita.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkLuminositaAuto
        '
        Me.chkLuminositaAuto.AutoSize = True
        Me.chkLuminositaAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkLuminositaAuto.Name = "chkLuminositaAuto"
        Me.chkLuminositaAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkLuminositaAuto.TabIndex = 3
        Me.chkLuminositaAuto.Text = "Auto"
        Me.chkLuminositaAuto.UseVisualStyleBackColor = True
        '
        'pnlContrasto
        '
        Me.pnlContrasto.Controls.Add(Me.lblContrasto)
        Me.pnlContrasto.Controls.Add(Me.trkContrasto)
        Me.pnlContrasto.Controls.Add(Me.nudContrasto)
        Me.pnlContrasto.Controls.Add(Me.chkContrastoAuto)
        Me.pnlContrasto.Location = New System.Drawing.Point(0, 36)
        Me.pnlContrasto.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlContrasto.Name = "pnlContrasto"
        Me.pnlContrasto.Size = New System.Drawing.Size(600, 36)
        Me.pnlContrasto.TabIndex = 1
        '
        'lblContrasto
        '
        Me.lblContrasto.AutoSize = True
        Me.lblContrasto.Location = New System.Drawing.Point(9, 10)
        Me.lblContrasto.Name = "lblContrasto"
        Me.lblContrasto.Size = New System.Drawing.Size(53, 16)
        Me.lblContrasto.TabIndex = 0
        Me.lblContrasto.Text = "Contrast"
        '
        'trkContrasto
        '
        Me.trkContrasto.AutoSize = False
        Me.trkContrasto.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkContrasto.Location = New System.Drawing.Point(160, 3)
        Me.trkContrasto.Name = "trkContrasto"
        Me.trkContrasto.Size = New System.Drawing.Size(230, 30)
        Me.trkContrasto.TabIndex = 1
        Me.trkContrasto.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudContrasto
        '
        Me.nudContrasto.BackColor = System.Drawing.Color.White
        Me.nudContrasto.ForeColor = System.Drawing.Color.Black
        Me.nudContrasto.Location = New System.Drawing.Point(396, 7)
        Me.nudContrasto.Name = "nudContrasto"
        Me.nudContrasto.Size = New System.Drawing.Size(64, 22)
        Me.nudContrasto.TabIndex = 2
        Me.nudContrasto.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkContrastoAuto
        '
        Me.chkContrastoAuto.AutoSize = True
        Me.chkContrastoAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkContrastoAuto.Name = "chkContrastoAuto"
        Me.chkContrastoAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkContrastoAuto.TabIndex = 3
        Me.chkContrastoAuto.Text = "Auto"
        Me.chkContrastoAuto.UseVisualStyleBackColor = True
        '
        'pnlTonalita
        '
        Me.pnlTonalita.Controls.Add(Me.lblTonalita)
        Me.pnlTonalita.Controls.Add(Me.trkTonalita)
        Me.pnlTonalita.Controls.Add(Me.nudTonalita)
        Me.pnlTonalita.Controls.Add(Me.chkTonalitaAuto)
        Me.pnlTonalita.Location = New System.Drawing.Point(0, 72)
        Me.pnlTonalita.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlTonalita.Name = "pnlTonalita"
        Me.pnlTonalita.Size = New System.Drawing.Size(600, 36)
        Me.pnlTonalita.TabIndex = 2
        '
        'lblTonalita
        '
        Me.lblTonalita.AutoSize = True
        Me.lblTonalita.Location = New System.Drawing.Point(9, 10)
        Me.lblTonalita.Name = "lblTonalita"
        Me.lblTonalita.Size = New System.Drawing.Size(28, 16)
        Me.lblTonalita.TabIndex = 0
        Me.lblTonalita.Text = "Hue"
        '
        'trkTonalita
        '
        Me.trkTonalita.AutoSize = False
        Me.trkTonalita.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkTonalita.Location = New System.Drawing.Point(160, 3)
        Me.trkTonalita.Name = "trkTonalita"
        Me.trkTonalita.Size = New System.Drawing.Size(230, 30)
        Me.trkTonalita.TabIndex = 1
        Me.trkTonalita.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudTonalita
        '
        Me.nudTonalita.BackColor = System.Drawing.Color.White
        Me.nudTonalita.ForeColor = System.Drawing.Color.Black
        Me.nudTonalita.Location = New System.Drawing.Point(396, 7)
        Me.nudTonalita.Name = "nudTonalita"
        Me.nudTonalita.Size = New System.Drawing.Size(64, 22)
        Me.nudTonalita.TabIndex = 2
        Me.nudTonalita.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkTonalitaAuto
        '
        Me.chkTonalitaAuto.AutoSize = True
        Me.chkTonalitaAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkTonalitaAuto.Name = "chkTonalitaAuto"
        Me.chkTonalitaAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkTonalitaAuto.TabIndex = 3
        Me.chkTonalitaAuto.Text = "Auto"
        Me.chkTonalitaAuto.UseVisualStyleBackColor = True
        '
        'pnlSaturazione
        '
        Me.pnlSaturazione.Controls.Add(Me.lblSaturazione)
        Me.pnlSaturazione.Controls.Add(Me.trkSaturazione)
        Me.pnlSaturazione.Controls.Add(Me.nudSaturazione)
        Me.pnlSaturazione.Controls.Add(Me.chkSaturazioneAuto)
        Me.pnlSaturazione.Location = New System.Drawing.Point(0, 108)
        Me.pnlSaturazione.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSaturazione.Name = "pnlSaturazione"
        Me.pnlSaturazione.Size = New System.Drawing.Size(600, 36)
        Me.pnlSaturazione.TabIndex = 3
        '
        'lblSaturazione
        '
        Me.lblSaturazione.AutoSize = True
        Me.lblSaturazione.Location = New System.Drawing.Point(9, 10)
        Me.lblSaturazione.Name = "lblSaturazione"
        Me.lblSaturazione.Size = New System.Drawing.Size(62, 16)
        Me.lblSaturazione.TabIndex = 0
        Me.lblSaturazione.Text = "Saturation"
        '
        'trkSaturazione
        '
        Me.trkSaturazione.AutoSize = False
        Me.trkSaturazione.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkSaturazione.Location = New System.Drawing.Point(160, 3)
        Me.trkSaturazione.Name = "trkSaturazione"
        Me.trkSaturazione.Size = New System.Drawing.Size(230, 30)
        Me.trkSaturazione.TabIndex = 1
        Me.trkSaturazione.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudSaturazione
        '
        Me.nudSaturazione.BackColor = System.Drawing.Color.White
        Me.nudSaturazione.ForeColor = System.Drawing.Color.Black
        Me.nudSaturazione.Location = New System.Drawing.Point(396, 7)
        Me.nudSaturazione.Name = "nudSaturazione"
        Me.nudSaturazione.Size = New System.Drawing.Size(64, 22)
        Me.nudSaturazione.TabIndex = 2
        Me.nudSaturazione.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkSaturazioneAuto
        '
        Me.chkSaturazioneAuto.AutoSize = True
        Me.chkSaturazioneAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkSaturazioneAuto.Name = "chkSaturazioneAuto"
        Me.chkSaturazioneAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkSaturazioneAuto.TabIndex = 3
        Me.chkSaturazioneAuto.Text = "Auto"
        Me.chkSaturazioneAuto.UseVisualStyleBackColor = True
        '
        'pnlNitidezza
        '
        Me.pnlNitidezza.Controls.Add(Me.lblNitidezza)
        Me.pnlNitidezza.Controls.Add(Me.trkNitidezza)
        Me.pnlNitidezza.Controls.Add(Me.nudNitidezza)
        Me.pnlNitidezza.Controls.Add(Me.chkNitidezzaAuto)
        Me.pnlNitidezza.Location = New System.Drawing.Point(0, 144)
        Me.pnlNitidezza.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlNitidezza.Name = "pnlNitidezza"
        Me.pnlNitidezza.Size = New System.Drawing.Size(600, 36)
        Me.pnlNitidezza.TabIndex = 4
        '
        'lblNitidezza
        '
        Me.lblNitidezza.AutoSize = True
        Me.lblNitidezza.Location = New System.Drawing.Point(9, 10)
        Me.lblNitidezza.Name = "lblNitidezza"
        Me.lblNitidezza.Size = New System.Drawing.Size(61, 16)
        Me.lblNitidezza.TabIndex = 0
        Me.lblNitidezza.Text = "Sharpness"
        '
        'trkNitidezza
        '
        Me.trkNitidezza.AutoSize = False
        Me.trkNitidezza.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkNitidezza.Location = New System.Drawing.Point(160, 3)
        Me.trkNitidezza.Name = "trkNitidezza"
        Me.trkNitidezza.Size = New System.Drawing.Size(230, 30)
        Me.trkNitidezza.TabIndex = 1
        Me.trkNitidezza.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudNitidezza
        '
        Me.nudNitidezza.BackColor = System.Drawing.Color.White
        Me.nudNitidezza.ForeColor = System.Drawing.Color.Black
        Me.nudNitidezza.Location = New System.Drawing.Point(396, 7)
        Me.nudNitidezza.Name = "nudNitidezza"
        Me.nudNitidezza.Size = New System.Drawing.Size(64, 22)
        Me.nudNitidezza.TabIndex = 2
        Me.nudNitidezza.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkNitidezzaAuto
        '
        Me.chkNitidezzaAuto.AutoSize = True
        Me.chkNitidezzaAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkNitidezzaAuto.Name = "chkNitidezzaAuto"
        Me.chkNitidezzaAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkNitidezzaAuto.TabIndex = 3
        Me.chkNitidezzaAuto.Text = "Auto"
        Me.chkNitidezzaAuto.UseVisualStyleBackColor = True
        '
        'pnlGamma
        '
        Me.pnlGamma.Controls.Add(Me.lblGamma)
        Me.pnlGamma.Controls.Add(Me.trkGamma)
        Me.pnlGamma.Controls.Add(Me.nudGamma)
        Me.pnlGamma.Controls.Add(Me.chkGammaAuto)
        Me.pnlGamma.Location = New System.Drawing.Point(0, 180)
        Me.pnlGamma.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlGamma.Name = "pnlGamma"
        Me.pnlGamma.Size = New System.Drawing.Size(600, 36)
        Me.pnlGamma.TabIndex = 5
        '
        'lblGamma
        '
        Me.lblGamma.AutoSize = True
        Me.lblGamma.Location = New System.Drawing.Point(9, 10)
        Me.lblGamma.Name = "lblGamma"
        Me.lblGamma.Size = New System.Drawing.Size(44, 16)
        Me.lblGamma.TabIndex = 0
        Me.lblGamma.Text = "Gamma"
        '
        'trkGamma
        '
        Me.trkGamma.AutoSize = False
        Me.trkGamma.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkGamma.Location = New System.Drawing.Point(160, 3)
        Me.trkGamma.Name = "trkGamma"
        Me.trkGamma.Size = New System.Drawing.Size(230, 30)
        Me.trkGamma.TabIndex = 1
        Me.trkGamma.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudGamma
        '
        Me.nudGamma.BackColor = System.Drawing.Color.White
        Me.nudGamma.ForeColor = System.Drawing.Color.Black
        Me.nudGamma.Location = New System.Drawing.Point(396, 7)
        Me.nudGamma.Name = "nudGamma"
        Me.nudGamma.Size = New System.Drawing.Size(64, 22)
        Me.nudGamma.TabIndex = 2
        Me.nudGamma.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkGammaAuto
        '
        Me.chkGammaAuto.AutoSize = True
        Me.chkGammaAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkGammaAuto.Name = "chkGammaAuto"
        Me.chkGammaAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkGammaAuto.TabIndex = 3
        Me.chkGammaAuto.Text = "Auto"
        Me.chkGammaAuto.UseVisualStyleBackColor = True
        '
        'pnlControluce
        '
        Me.pnlControluce.Controls.Add(Me.lblControluce)
        Me.pnlControluce.Controls.Add(Me.trkControluce)
        Me.pnlControluce.Controls.Add(Me.nudControluce)
        Me.pnlControluce.Controls.Add(Me.chkControluceAuto)
        Me.pnlControluce.Location = New System.Drawing.Point(0, 216)
        Me.pnlControluce.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlControluce.Name = "pnlControluce"
        Me.pnlControluce.Size = New System.Drawing.Size(600, 36)
        Me.pnlControluce.TabIndex = 6
        '
        'lblControluce
        '
        Me.lblControluce.AutoSize = True
        Me.lblControluce.Location = New System.Drawing.Point(9, 10)
        Me.lblControluce.Name = "lblControluce"
        Me.lblControluce.Size = New System.Drawing.Size(140, 16)
        Me.lblControluce.TabIndex = 0
        Me.lblControluce.Text = "Backlight compensation"
        '
        'trkControluce
        '
        Me.trkControluce.AutoSize = False
        Me.trkControluce.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkControluce.Location = New System.Drawing.Point(160, 3)
        Me.trkControluce.Name = "trkControluce"
        Me.trkControluce.Size = New System.Drawing.Size(230, 30)
        Me.trkControluce.TabIndex = 1
        Me.trkControluce.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudControluce
        '
        Me.nudControluce.BackColor = System.Drawing.Color.White
        Me.nudControluce.ForeColor = System.Drawing.Color.Black
        Me.nudControluce.Location = New System.Drawing.Point(396, 7)
        Me.nudControluce.Name = "nudControluce"
        Me.nudControluce.Size = New System.Drawing.Size(64, 22)
        Me.nudControluce.TabIndex = 2
        Me.nudControluce.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkControluceAuto
        '
        Me.chkControluceAuto.AutoSize = True
        Me.chkControluceAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkControluceAuto.Name = "chkControluceAuto"
        Me.chkControluceAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkControluceAuto.TabIndex = 3
        Me.chkControluceAuto.Text = "Auto"
        Me.chkControluceAuto.UseVisualStyleBackColor = True
        '
        'pnlEsposizione
        '
        Me.pnlEsposizione.Controls.Add(Me.lblEsposizione)
        Me.pnlEsposizione.Controls.Add(Me.trkEsposizione)
        Me.pnlEsposizione.Controls.Add(Me.nudEsposizione)
        Me.pnlEsposizione.Controls.Add(Me.chkEsposizioneAuto)
        Me.pnlEsposizione.Controls.Add(Me.lblTempoEsposizione)
        Me.pnlEsposizione.Location = New System.Drawing.Point(0, 252)
        Me.pnlEsposizione.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlEsposizione.Name = "pnlEsposizione"
        Me.pnlEsposizione.Size = New System.Drawing.Size(600, 36)
        Me.pnlEsposizione.TabIndex = 7
        '
        'lblEsposizione
        '
        Me.lblEsposizione.AutoSize = True
        Me.lblEsposizione.Location = New System.Drawing.Point(9, 10)
        Me.lblEsposizione.Name = "lblEsposizione"
        Me.lblEsposizione.Size = New System.Drawing.Size(55, 16)
        Me.lblEsposizione.TabIndex = 0
        Me.lblEsposizione.Text = "Exposure"
        '
        'trkEsposizione
        '
        Me.trkEsposizione.AutoSize = False
        Me.trkEsposizione.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkEsposizione.Location = New System.Drawing.Point(160, 3)
        Me.trkEsposizione.Name = "trkEsposizione"
        Me.trkEsposizione.Size = New System.Drawing.Size(230, 30)
        Me.trkEsposizione.TabIndex = 1
        Me.trkEsposizione.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudEsposizione
        '
        Me.nudEsposizione.BackColor = System.Drawing.Color.White
        Me.nudEsposizione.ForeColor = System.Drawing.Color.Black
        Me.nudEsposizione.Location = New System.Drawing.Point(396, 7)
        Me.nudEsposizione.Name = "nudEsposizione"
        Me.nudEsposizione.Size = New System.Drawing.Size(64, 22)
        Me.nudEsposizione.TabIndex = 2
        Me.nudEsposizione.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkEsposizioneAuto
        '
        Me.chkEsposizioneAuto.AutoSize = True
        Me.chkEsposizioneAuto.Location = New System.Drawing.Point(468, 9)
        Me.chkEsposizioneAuto.Name = "chkEsposizioneAuto"
        Me.chkEsposizioneAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkEsposizioneAuto.TabIndex = 3
        Me.chkEsposizioneAuto.Text = "Auto"
        Me.chkEsposizioneAuto.UseVisualStyleBackColor = True
        '
        'lblTempoEsposizione
        '
        Me.lblTempoEsposizione.AutoSize = True
        Me.lblTempoEsposizione.Location = New System.Drawing.Point(524, 10)
        Me.lblTempoEsposizione.Name = "lblTempoEsposizione"
        Me.lblTempoEsposizione.Size = New System.Drawing.Size(40, 16)
        Me.lblTempoEsposizione.TabIndex = 4
        Me.lblTempoEsposizione.Text = "1/64 s"
        '
        'grpBilanciamento
        '
        Me.grpBilanciamento.Controls.Add(Me.chkBilanciamentoAuto)
        Me.grpBilanciamento.Controls.Add(Me.lblRosso)
        Me.grpBilanciamento.Controls.Add(Me.trkRosso)
        Me.grpBilanciamento.Controls.Add(Me.nudRosso)
        Me.grpBilanciamento.Controls.Add(Me.lblVerde)
        Me.grpBilanciamento.Controls.Add(Me.trkVerde)
        Me.grpBilanciamento.Controls.Add(Me.nudVerde)
        Me.grpBilanciamento.Controls.Add(Me.lblBlu)
        Me.grpBilanciamento.Controls.Add(Me.trkBlu)
        Me.grpBilanciamento.Controls.Add(Me.nudBlu)
        Me.grpBilanciamento.ForeColor = System.Drawing.Color.Gainsboro
        Me.grpBilanciamento.Location = New System.Drawing.Point(0, 294)
        Me.grpBilanciamento.Margin = New System.Windows.Forms.Padding(0, 6, 0, 0)
        Me.grpBilanciamento.Name = "grpBilanciamento"
        Me.grpBilanciamento.Size = New System.Drawing.Size(600, 160)
        Me.grpBilanciamento.TabIndex = 8
        Me.grpBilanciamento.TabStop = False
        Me.grpBilanciamento.Text = "White balance"
        '
        'chkBilanciamentoAuto
        '
        Me.chkBilanciamentoAuto.AutoSize = True
        Me.chkBilanciamentoAuto.Location = New System.Drawing.Point(9, 22)
        Me.chkBilanciamentoAuto.Name = "chkBilanciamentoAuto"
        Me.chkBilanciamentoAuto.Size = New System.Drawing.Size(49, 20)
        Me.chkBilanciamentoAuto.TabIndex = 0
        Me.chkBilanciamentoAuto.Text = "Auto"
        Me.chkBilanciamentoAuto.UseVisualStyleBackColor = True
        '
        'lblRosso
        '
        Me.lblRosso.AutoSize = True
        Me.lblRosso.Location = New System.Drawing.Point(9, 58)
        Me.lblRosso.Name = "lblRosso"
        Me.lblRosso.Size = New System.Drawing.Size(28, 16)
        Me.lblRosso.TabIndex = 1
        Me.lblRosso.Text = "Red"
        '
        'trkRosso
        '
        Me.trkRosso.AutoSize = False
        Me.trkRosso.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkRosso.Location = New System.Drawing.Point(160, 51)
        Me.trkRosso.Name = "trkRosso"
        Me.trkRosso.Size = New System.Drawing.Size(230, 30)
        Me.trkRosso.TabIndex = 2
        Me.trkRosso.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudRosso
        '
        Me.nudRosso.BackColor = System.Drawing.Color.White
        Me.nudRosso.ForeColor = System.Drawing.Color.Black
        Me.nudRosso.Location = New System.Drawing.Point(396, 55)
        Me.nudRosso.Name = "nudRosso"
        Me.nudRosso.Size = New System.Drawing.Size(64, 22)
        Me.nudRosso.TabIndex = 3
        Me.nudRosso.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblVerde
        '
        Me.lblVerde.AutoSize = True
        Me.lblVerde.Location = New System.Drawing.Point(9, 94)
        Me.lblVerde.Name = "lblVerde"
        Me.lblVerde.Size = New System.Drawing.Size(38, 16)
        Me.lblVerde.TabIndex = 4
        Me.lblVerde.Text = "Green"
        '
        'trkVerde
        '
        Me.trkVerde.AutoSize = False
        Me.trkVerde.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkVerde.Location = New System.Drawing.Point(160, 87)
        Me.trkVerde.Name = "trkVerde"
        Me.trkVerde.Size = New System.Drawing.Size(230, 30)
        Me.trkVerde.TabIndex = 5
        Me.trkVerde.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudVerde
        '
        Me.nudVerde.BackColor = System.Drawing.Color.White
        Me.nudVerde.ForeColor = System.Drawing.Color.Black
        Me.nudVerde.Location = New System.Drawing.Point(396, 91)
        Me.nudVerde.Name = "nudVerde"
        Me.nudVerde.Size = New System.Drawing.Size(64, 22)
        Me.nudVerde.TabIndex = 6
        Me.nudVerde.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblBlu
        '
        Me.lblBlu.AutoSize = True
        Me.lblBlu.Location = New System.Drawing.Point(9, 130)
        Me.lblBlu.Name = "lblBlu"
        Me.lblBlu.Size = New System.Drawing.Size(30, 16)
        Me.lblBlu.TabIndex = 7
        Me.lblBlu.Text = "Blue"
        '
        'trkBlu
        '
        Me.trkBlu.AutoSize = False
        Me.trkBlu.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.trkBlu.Location = New System.Drawing.Point(160, 123)
        Me.trkBlu.Name = "trkBlu"
        Me.trkBlu.Size = New System.Drawing.Size(230, 30)
        Me.trkBlu.TabIndex = 8
        Me.trkBlu.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'nudBlu
        '
        Me.nudBlu.BackColor = System.Drawing.Color.White
        Me.nudBlu.ForeColor = System.Drawing.Color.Black
        Me.nudBlu.Location = New System.Drawing.Point(396, 127)
        Me.nudBlu.Name = "nudBlu"
        Me.nudBlu.Size = New System.Drawing.Size(64, 22)
        Me.nudBlu.TabIndex = 9
        Me.nudBlu.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'pnlPulsanti
        '
        Me.pnlPulsanti.Controls.Add(Me.btnOk)
        Me.pnlPulsanti.Controls.Add(Me.btnAnnulla)
        Me.pnlPulsanti.Location = New System.Drawing.Point(0, 454)
        Me.pnlPulsanti.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlPulsanti.Name = "pnlPulsanti"
        Me.pnlPulsanti.Size = New System.Drawing.Size(600, 52)
        Me.pnlPulsanti.TabIndex = 9
        '
        'btnOk
        '
        Me.btnOk.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(154, Byte), Integer), CType(CType(154, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.btnOk.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.btnOk.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOk.Location = New System.Drawing.Point(372, 10)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(110, 36)
        Me.btnOk.TabIndex = 0
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = False
        '
        'btnAnnulla
        '
        Me.btnAnnulla.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnAnnulla.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAnnulla.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(154, Byte), Integer), CType(CType(154, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.btnAnnulla.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Black
        Me.btnAnnulla.FlatAppearance.MouseOverBackColor = System.Drawing.Color.DimGray
        Me.btnAnnulla.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAnnulla.Location = New System.Drawing.Point(488, 10)
        Me.btnAnnulla.Name = "btnAnnulla"
        Me.btnAnnulla.Size = New System.Drawing.Size(110, 36)
        Me.btnAnnulla.TabIndex = 1
        Me.btnAnnulla.Text = "Cancel"
        Me.btnAnnulla.UseVisualStyleBackColor = False
        '
        'tmrAggiorna
        '
        Me.tmrAggiorna.Interval = 500
        '
        'frmRegolazioni
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.CancelButton = Me.btnAnnulla
        Me.ClientSize = New System.Drawing.Size(624, 530)
        Me.Controls.Add(Me.flpRighe)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegolazioni"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 12, 12)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Camera settings"
        Me.flpRighe.ResumeLayout(False)
        Me.pnlLuminosita.ResumeLayout(False)
        Me.pnlLuminosita.PerformLayout()
        CType(Me.trkLuminosita, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudLuminosita, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlContrasto.ResumeLayout(False)
        Me.pnlContrasto.PerformLayout()
        CType(Me.trkContrasto, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudContrasto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTonalita.ResumeLayout(False)
        Me.pnlTonalita.PerformLayout()
        CType(Me.trkTonalita, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTonalita, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSaturazione.ResumeLayout(False)
        Me.pnlSaturazione.PerformLayout()
        CType(Me.trkSaturazione, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSaturazione, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlNitidezza.ResumeLayout(False)
        Me.pnlNitidezza.PerformLayout()
        CType(Me.trkNitidezza, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudNitidezza, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlGamma.ResumeLayout(False)
        Me.pnlGamma.PerformLayout()
        CType(Me.trkGamma, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudGamma, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlControluce.ResumeLayout(False)
        Me.pnlControluce.PerformLayout()
        CType(Me.trkControluce, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudControluce, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlEsposizione.ResumeLayout(False)
        Me.pnlEsposizione.PerformLayout()
        CType(Me.trkEsposizione, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudEsposizione, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpBilanciamento.ResumeLayout(False)
        Me.grpBilanciamento.PerformLayout()
        CType(Me.trkRosso, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRosso, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trkVerde, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudVerde, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trkBlu, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudBlu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPulsanti.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents flpRighe As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents pnlLuminosita As System.Windows.Forms.Panel
    Friend WithEvents lblLuminosita As System.Windows.Forms.Label
    Friend WithEvents trkLuminosita As System.Windows.Forms.TrackBar
    Friend WithEvents nudLuminosita As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkLuminositaAuto As System.Windows.Forms.CheckBox
    Friend WithEvents pnlContrasto As System.Windows.Forms.Panel
    Friend WithEvents lblContrasto As System.Windows.Forms.Label
    Friend WithEvents trkContrasto As System.Windows.Forms.TrackBar
    Friend WithEvents nudContrasto As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkContrastoAuto As System.Windows.Forms.CheckBox
    Friend WithEvents pnlTonalita As System.Windows.Forms.Panel
    Friend WithEvents lblTonalita As System.Windows.Forms.Label
    Friend WithEvents trkTonalita As System.Windows.Forms.TrackBar
    Friend WithEvents nudTonalita As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkTonalitaAuto As System.Windows.Forms.CheckBox
    Friend WithEvents pnlSaturazione As System.Windows.Forms.Panel
    Friend WithEvents lblSaturazione As System.Windows.Forms.Label
    Friend WithEvents trkSaturazione As System.Windows.Forms.TrackBar
    Friend WithEvents nudSaturazione As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkSaturazioneAuto As System.Windows.Forms.CheckBox
    Friend WithEvents pnlNitidezza As System.Windows.Forms.Panel
    Friend WithEvents lblNitidezza As System.Windows.Forms.Label
    Friend WithEvents trkNitidezza As System.Windows.Forms.TrackBar
    Friend WithEvents nudNitidezza As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkNitidezzaAuto As System.Windows.Forms.CheckBox
    Friend WithEvents pnlGamma As System.Windows.Forms.Panel
    Friend WithEvents lblGamma As System.Windows.Forms.Label
    Friend WithEvents trkGamma As System.Windows.Forms.TrackBar
    Friend WithEvents nudGamma As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkGammaAuto As System.Windows.Forms.CheckBox
    Friend WithEvents pnlControluce As System.Windows.Forms.Panel
    Friend WithEvents lblControluce As System.Windows.Forms.Label
    Friend WithEvents trkControluce As System.Windows.Forms.TrackBar
    Friend WithEvents nudControluce As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkControluceAuto As System.Windows.Forms.CheckBox
    Friend WithEvents pnlEsposizione As System.Windows.Forms.Panel
    Friend WithEvents lblEsposizione As System.Windows.Forms.Label
    Friend WithEvents trkEsposizione As System.Windows.Forms.TrackBar
    Friend WithEvents nudEsposizione As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkEsposizioneAuto As System.Windows.Forms.CheckBox
    Friend WithEvents lblTempoEsposizione As System.Windows.Forms.Label
    Friend WithEvents grpBilanciamento As System.Windows.Forms.GroupBox
    Friend WithEvents chkBilanciamentoAuto As System.Windows.Forms.CheckBox
    Friend WithEvents lblRosso As System.Windows.Forms.Label
    Friend WithEvents trkRosso As System.Windows.Forms.TrackBar
    Friend WithEvents nudRosso As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblVerde As System.Windows.Forms.Label
    Friend WithEvents trkVerde As System.Windows.Forms.TrackBar
    Friend WithEvents nudVerde As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblBlu As System.Windows.Forms.Label
    Friend WithEvents trkBlu As System.Windows.Forms.TrackBar
    Friend WithEvents nudBlu As System.Windows.Forms.NumericUpDown
    Friend WithEvents pnlPulsanti As System.Windows.Forms.Panel
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnAnnulla As System.Windows.Forms.Button
    Friend WithEvents tmrAggiorna As System.Windows.Forms.Timer
End Class
