// FrmCoil: the coil form (Tool > Coil). It was not in the repository; written from its callers:
// Form1 creates it with itself, starts the COIL polling (SetCoilData) before ShowDialog and hands
// each COILDATA reply to Update(COIL). The form sends a coil command (CmdCoil), the ADC/PWM scale
// (CmdCoilConfig) and stops the polling when it closes (ResetCoilData).
using System;
using System.Globalization;
using System.Windows.Forms;

namespace ISOVisual
{
    public partial class FrmCoil : Form
    {
        /// <summary>One COILDATA reply: position, PWM, ADC and probe position.</summary>
        public struct COIL
        {
            public float quota;
            public int pwm;
            public int adc;
            public int qTasta;
        }

        Form1 frm;

        public FrmCoil(Form1 form1)
        {
            InitializeComponent();
            frm = form1;
        }

        public void Update(COIL coil)
        {
            lblQuota.Text = coil.quota.ToString("0.000", CultureInfo.CurrentCulture);
            lblPwm.Text = coil.pwm.ToString();
            lblAdc.Text = coil.adc.ToString();
            lblTasta.Text = coil.qTasta.ToString();
        }

        private void btnComando_Click(object sender, EventArgs e)
        {
            frm.CmdCoil(txtComando.Text);
        }

        private void btnConfig_Click(object sender, EventArgs e)
        {
            frm.CmdCoilConfig((int)numScalaAdc.Value, (int)numScalaPwm.Value);
        }

        private void FrmCoil_FormClosing(object sender, FormClosingEventArgs e)
        {
            frm.ResetCoilData();
        }
    }
}
