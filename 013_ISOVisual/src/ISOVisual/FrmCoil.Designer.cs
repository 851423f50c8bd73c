namespace ISOVisual
{
    partial class FrmCoil
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.lblQuota = new System.Windows.Forms.Label();
            this.lblPwm = new System.Windows.Forms.Label();
            this.lblAdc = new System.Windows.Forms.Label();
            this.lblTasta = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.txtComando = new System.Windows.Forms.TextBox();
            this.btnComando = new System.Windows.Forms.Button();
            this.numScalaAdc = new System.Windows.Forms.NumericUpDown();
            this.numScalaPwm = new System.Windows.Forms.NumericUpDown();
            this.btnConfig = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(12, 12);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(80, 20);
            this.label1.Text = "Quota";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(12, 40);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(80, 20);
            this.label2.Text = "PWM";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(12, 68);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(80, 20);
            this.label3.Text = "ADC";
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(12, 96);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(80, 20);
            this.label4.Text = "Q tasta";
            // 
            // lblQuota
            // 
            this.lblQuota.Location = new System.Drawing.Point(100, 12);
            this.lblQuota.Name = "lblQuota";
            this.lblQuota.Size = new System.Drawing.Size(120, 20);
            this.lblQuota.Text = "0";
            this.lblQuota.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            // 
            // lblPwm
            // 
            this.lblPwm.Location = new System.Drawing.Point(100, 40);
            this.lblPwm.Name = "lblPwm";
            this.lblPwm.Size = new System.Drawing.Size(120, 20);
            this.lblPwm.Text = "0";
            this.lblPwm.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            // 
            // lblAdc
            // 
            this.lblAdc.Location = new System.Drawing.Point(100, 68);
            this.lblAdc.Name = "lblAdc";
            this.lblAdc.Size = new System.Drawing.Size(120, 20);
            this.lblAdc.Text = "0";
            this.lblAdc.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            // 
            // lblTasta
            // 
            this.lblTasta.Location = new System.Drawing.Point(100, 96);
            this.lblTasta.Name = "lblTasta";
            this.lblTasta.Size = new System.Drawing.Size(120, 20);
            this.lblTasta.Text = "0";
            this.lblTasta.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            // 
            // label5
            // 
            this.label5.Location = new System.Drawing.Point(12, 132);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(80, 20);
            this.label5.Text = "Comando";
            // 
            // txtComando
            // 
            this.txtComando.Location = new System.Drawing.Point(100, 130);
            this.txtComando.Name = "txtComando";
            this.txtComando.Size = new System.Drawing.Size(120, 20);
            this.txtComando.TabIndex = 0;
            // 
            // btnComando
            // 
            this.btnComando.Location = new System.Drawing.Point(230, 127);
            this.btnComando.Name = "btnComando";
            this.btnComando.Size = new System.Drawing.Size(90, 26);
            this.btnComando.TabIndex = 1;
            this.btnComando.Text = "Invia";
            this.btnComando.UseVisualStyleBackColor = true;
            this.btnComando.Click += new System.EventHandler(this.btnComando_Click);
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(12, 166);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(80, 20);
            this.label6.Text = "Scala ADC";
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(12, 194);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(80, 20);
            this.label7.Text = "Scala PWM";
            // 
            // numScalaAdc
            // 
            this.numScalaAdc.Location = new System.Drawing.Point(100, 164);
            this.numScalaAdc.Maximum = new decimal(new int[] {1000000, 0, 0, 0});
            this.numScalaAdc.Name = "numScalaAdc";
            this.numScalaAdc.Size = new System.Drawing.Size(120, 20);
            this.numScalaAdc.TabIndex = 2;
            // 
            // numScalaPwm
            // 
            this.numScalaPwm.Location = new System.Drawing.Point(100, 192);
            this.numScalaPwm.Maximum = new decimal(new int[] {1000000, 0, 0, 0});
            this.numScalaPwm.Name = "numScalaPwm";
            this.numScalaPwm.Size = new System.Drawing.Size(120, 20);
            this.numScalaPwm.TabIndex = 3;
            // 
            // btnConfig
            // 
            this.btnConfig.Location = new System.Drawing.Point(230, 177);
            this.btnConfig.Name = "btnConfig";
            this.btnConfig.Size = new System.Drawing.Size(90, 26);
            this.btnConfig.TabIndex = 4;
            this.btnConfig.Text = "Config";
            this.btnConfig.UseVisualStyleBackColor = true;
            this.btnConfig.Click += new System.EventHandler(this.btnConfig_Click);
            // 
            // FrmCoil
            // 
            this.ClientSize = new System.Drawing.Size(340, 230);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.lblQuota);
            this.Controls.Add(this.lblPwm);
            this.Controls.Add(this.lblAdc);
            this.Controls.Add(this.lblTasta);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.txtComando);
            this.Controls.Add(this.btnComando);
            this.Controls.Add(this.numScalaAdc);
            this.Controls.Add(this.numScalaPwm);
            this.Controls.Add(this.btnConfig);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "FrmCoil";
            this.Text = "Coil";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FrmCoil_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label lblQuota;
        private System.Windows.Forms.Label lblPwm;
        private System.Windows.Forms.Label lblAdc;
        private System.Windows.Forms.Label lblTasta;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.TextBox txtComando;
        private System.Windows.Forms.Button btnComando;
        private System.Windows.Forms.NumericUpDown numScalaAdc;
        private System.Windows.Forms.NumericUpDown numScalaPwm;
        private System.Windows.Forms.Button btnConfig;
    }
}
