namespace ISOVisual
{
    partial class Form2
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
            this.numWindow = new System.Windows.Forms.NumericUpDown();
            this.label1 = new System.Windows.Forms.Label();
            this.numMode = new System.Windows.Forms.NumericUpDown();
            this.label2 = new System.Windows.Forms.Label();
            this.numTrack1 = new System.Windows.Forms.NumericUpDown();
            this.label3 = new System.Windows.Forms.Label();
            this.numTrack2 = new System.Windows.Forms.NumericUpDown();
            this.label4 = new System.Windows.Forms.Label();
            this.numTrack3 = new System.Windows.Forms.NumericUpDown();
            this.label5 = new System.Windows.Forms.Label();
            this.numJog = new System.Windows.Forms.NumericUpDown();
            this.label6 = new System.Windows.Forms.Label();
            this.numFiltro = new System.Windows.Forms.NumericUpDown();
            this.label7 = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.txtUpdate = new System.Windows.Forms.TextBox();
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(12, 14);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(170, 15);
            this.label1.Text = "Scope window (ms)";
            // 
            // numWindow
            // 
            this.numWindow.Location = new System.Drawing.Point(190, 12);
            this.numWindow.Minimum = new decimal(new int[] {100, 0, 0, 0});
            this.numWindow.Maximum = new decimal(new int[] {1000000, 0, 0, 0});
            this.numWindow.Name = "numWindow";
            this.numWindow.Size = new System.Drawing.Size(120, 20);
            this.numWindow.TabIndex = 0;
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(12, 42);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(170, 15);
            this.label2.Text = "Scope mode (1 speed, 2 raw)";
            // 
            // numMode
            // 
            this.numMode.Location = new System.Drawing.Point(190, 40);
            this.numMode.Minimum = new decimal(new int[] {1, 0, 0, 0});
            this.numMode.Maximum = new decimal(new int[] {2, 0, 0, 0});
            this.numMode.Name = "numMode";
            this.numMode.Size = new System.Drawing.Size(120, 20);
            this.numMode.TabIndex = 1;
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(12, 70);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(170, 15);
            this.label3.Text = "Track 1 (0-7)";
            // 
            // numTrack1
            // 
            this.numTrack1.Location = new System.Drawing.Point(190, 68);
            this.numTrack1.Minimum = new decimal(new int[] {0, 0, 0, 0});
            this.numTrack1.Maximum = new decimal(new int[] {7, 0, 0, 0});
            this.numTrack1.Name = "numTrack1";
            this.numTrack1.Size = new System.Drawing.Size(120, 20);
            this.numTrack1.TabIndex = 2;
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(12, 98);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(170, 15);
            this.label4.Text = "Track 2 (0-7)";
            // 
            // numTrack2
            // 
            this.numTrack2.Location = new System.Drawing.Point(190, 96);
            this.numTrack2.Minimum = new decimal(new int[] {0, 0, 0, 0});
            this.numTrack2.Maximum = new decimal(new int[] {7, 0, 0, 0});
            this.numTrack2.Name = "numTrack2";
            this.numTrack2.Size = new System.Drawing.Size(120, 20);
            this.numTrack2.TabIndex = 3;
            // 
            // label5
            // 
            this.label5.Location = new System.Drawing.Point(12, 126);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(170, 15);
            this.label5.Text = "Track 3 (0-7)";
            // 
            // numTrack3
            // 
            this.numTrack3.Location = new System.Drawing.Point(190, 124);
            this.numTrack3.Minimum = new decimal(new int[] {0, 0, 0, 0});
            this.numTrack3.Maximum = new decimal(new int[] {7, 0, 0, 0});
            this.numTrack3.Name = "numTrack3";
            this.numTrack3.Size = new System.Drawing.Size(120, 20);
            this.numTrack3.TabIndex = 4;
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(12, 154);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(170, 15);
            this.label6.Text = "Jog feed";
            // 
            // numJog
            // 
            this.numJog.Location = new System.Drawing.Point(190, 152);
            this.numJog.Minimum = new decimal(new int[] {1, 0, 0, 0});
            this.numJog.Maximum = new decimal(new int[] {100000, 0, 0, 0});
            this.numJog.Name = "numJog";
            this.numJog.Size = new System.Drawing.Size(120, 20);
            this.numJog.TabIndex = 5;
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(12, 182);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(170, 15);
            this.label7.Text = "Filtro";
            // 
            // numFiltro
            // 
            this.numFiltro.Location = new System.Drawing.Point(190, 180);
            this.numFiltro.Minimum = new decimal(new int[] {1, 0, 0, 0});
            this.numFiltro.Maximum = new decimal(new int[] {1000, 0, 0, 0});
            this.numFiltro.Name = "numFiltro";
            this.numFiltro.Size = new System.Drawing.Size(120, 20);
            this.numFiltro.TabIndex = 6;
            // 
            // label8
            // 
            this.label8.Location = new System.Drawing.Point(12, 210);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(170, 15);
            this.label8.Text = "UpdateManager path";
            // 
            // txtUpdate
            // 
            this.txtUpdate.Location = new System.Drawing.Point(190, 208);
            this.txtUpdate.Name = "txtUpdate";
            this.txtUpdate.Size = new System.Drawing.Size(220, 20);
            this.txtUpdate.TabIndex = 7;
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(190, 244);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(100, 28);
            this.btnOk.TabIndex = 8;
            this.btnOk.Text = "OK";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(300, 244);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(100, 28);
            this.btnCancel.TabIndex = 9;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // Form2
            // 
            this.AcceptButton = this.btnOk;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(430, 288);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.numWindow);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.numMode);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.numTrack1);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.numTrack2);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.numTrack3);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.numJog);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.numFiltro);
            this.Controls.Add(this.label8);
            this.Controls.Add(this.txtUpdate);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "Form2";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Option";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.NumericUpDown numWindow;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.NumericUpDown numMode;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown numTrack1;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.NumericUpDown numTrack2;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.NumericUpDown numTrack3;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.NumericUpDown numJog;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.NumericUpDown numFiltro;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.TextBox txtUpdate;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnCancel;
    }
}
